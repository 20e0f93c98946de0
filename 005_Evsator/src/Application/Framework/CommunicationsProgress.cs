/*
 * Callback signature for transfer progress: whether sending, the total byte count and the bytes
 * transferred so far.
 */
namespace Evsator.Application.Framework
{
    public delegate void CommunicationsProgress(bool send, int totalBytes, int bytesTransferred);
}
