namespace TorriBex.SmartCard.Container
{
    /// <summary>
    /// A Container Element contains the name of the feature/component/whatever, and the value is stored in a byte array.
    /// </summary>
    public class ContainerElement
    {
        /// <summary>
        /// Name / Feature 
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Value if the feature
        /// </summary>
        public byte[] Value { get; set; }

        /// <summary>
        /// This parameterless constructor leaves Name and Value null.
        /// </summary>
        public ContainerElement() { }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        public ContainerElement(string name, byte[] value)
        {
            // The array is stored by reference, so later changes to the caller's array show
            // through Value.
            Name = name;
            Value = value;
        }
    }
}
