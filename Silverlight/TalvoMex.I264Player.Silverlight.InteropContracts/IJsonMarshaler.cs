/*
 * Contract for objects that produce their own JSON string.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts
{
    public interface IJsonMarshaler
    {
        string GetJson();
    }
}
