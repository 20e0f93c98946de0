namespace TorriBex.Collections
{
    /// <summary>
    /// Possible actions to update collection contents.
    /// </summary>
    public enum ListDiffActionType
    {
        /// <summary>
        /// Kinds of change used to bring one list in line with another.
        /// </summary>
        Update,
        Add,
        Remove,
    }
}
