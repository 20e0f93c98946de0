namespace TorriBex.Collections
{
    /// <summary>
    /// One step of a list difference: the source item (default for Add) and the destination item
    /// (default for Remove).
    /// </summary>
    public class ListDiffAction<S, D>
    {
        public ListDiffAction(ListDiffActionType actionType, S source, D destination)
        {
            ActionType = actionType;
            Source = source;
            Destination = destination;
        }

        public ListDiffActionType ActionType { get; private set; }

        public S Source { get; private set; }

        public D Destination { get; private set; }
    }
}
