using hssNET;
namespace hssNET
{
    public class Channel
    {
    }
}
