namespace Evsator.SecureStorage
{
    /// <summary>
    /// A run of free pages in the container; a start block of 0 marks an unused slot.
    /// </summary>
    internal class DeleteChainEntry
    {
        internal int _startBlock;
        internal int _contiguousBlocks;
    }
}
