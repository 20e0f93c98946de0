using System;
using TorriBex.Biometric;

namespace TorriBex.Data
{
    /// <summary>
    /// Print contains print template.  Print is also applied to operator which is why it is defined here.
    /// </summary>
    public class PrintLocal
    {
        public PrintLocal()
        {
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
            // TemplateType starts as Unknown until the template format is set; ID stays
            // Guid.Empty.
            TemplateType = TemplateType.Unknown;
        }

        /// <summary>
        /// Print Identifier.  The same Identifier is used to identify a print on the card and within the database.
        /// </summary>
        public Guid ID { get; set; }

        /// <summary>
        /// Finger number.
        /// </summary>
        public int Finger { get; set; }

        /// <summary>
        /// The print template.
        /// </summary>
        public byte[] Template { get; set; }

        /// <summary>
        /// Template type which defines the format of the Template.
        /// </summary>
        public TemplateType TemplateType { get; set; }

        /// <summary>
        /// Finger image.
        /// </summary>
        public byte[] FingerImg { get; set; }

        /// <summary>
        /// The date this biometric template was created.
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// The date this biometric template was modified.
        /// </summary>
        public DateTime ModifiedOn { get; set; }

        /// <summary>
        /// A biometric template enrolled as a duressed print.
        /// </summary>
        public bool DuressFinger { get; set; }

    }
}
