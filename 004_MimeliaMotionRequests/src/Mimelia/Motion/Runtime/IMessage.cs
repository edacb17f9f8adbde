namespace Mimelia.Motion.Runtime
{
    /// <summary>
    /// A request, response or event that travels between the library and its devices as one BSON
    /// document.
    /// </summary>
    public interface IMessage
    {
        byte[] ToByteArray();
    }
}
