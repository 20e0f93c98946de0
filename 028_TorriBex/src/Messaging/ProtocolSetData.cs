/*
 * A protocol element whose payload is a nested collection of elements rather than stored bytes.
 * Value is computed from the children on every read through RalleTix2Writer. Assigning Value
 * parses the bytes into a new child collection, replacing the old one.
 */
namespace TorriBex.Messaging
{
    public class ProtocolSetData : ProtocolData
    {
        private bool disposed = false;

        public ProtocolSetData()
        {
            DataElements = new ProtocolDataCollection();
        }
        
        public ProtocolDataCollection DataElements { get; private set; }

        public override byte[] Value
        {
            get { return TorriBex.Messaging.RalleTix2.RalleTix2Writer.WriteDataElements(DataElements); } 
            set { DataElements = new ProtocolDataCollection(RalleTix2.RalleTix2Parser.GetDataElements(value)); }
        }

        public override long CalculateLength()
        {
            // Starts at 4 and adds each child's length plus 6. For example, children of 3 and 5
            // bytes give 4 + 9 + 11 = 24. Nested sets recurse through the virtual call.
            long length = 4;

            foreach (ProtocolData item in DataElements)
                length += item.CalculateLength() + 2 + 4;

            return length;
        }

        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    foreach (var data in DataElements)
                    {
                        data.Dispose();
                    }

                    // The collection is nulled once its children are disposed, so Value and
                    // CalculateLength throw NullReferenceException afterwards.
                    DataElements = null;
                    disposed = true;
                }

                base.Dispose(disposing);
            }
        }
    }
}
