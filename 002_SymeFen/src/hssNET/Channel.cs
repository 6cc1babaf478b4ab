/*
 * Declares an empty public class Channel.
 */
namespace hssNET
{
    public class Channel
    {
    }
}
