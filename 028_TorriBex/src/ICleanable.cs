namespace TorriBex
{
    /// <summary>
    /// Lets an object release its resources when Cleanup is called.
    /// </summary>
    public interface ICleanable
    {
        void Cleanup();
    }
}
