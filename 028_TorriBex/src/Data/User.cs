/*
 * Plain person record with timestamps and descriptive fields;
 * TurkishSyrianRefugeeUser.GetUserObject fills its Id, PanelUserID, names, gender and Birthday.
 */
using System;



namespace TorriBex.Data
{
    public class User 
    {
        #region Constructor
        public User() : base()
        {
            // Each timestamp reads DateTime.UtcNow separately, so they may differ by a few ticks.
            // ValidOn and ExpiredOn start at creation time rather than null.
            ValidOn = DateTime.UtcNow;
            ExpiredOn = DateTime.UtcNow;
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
        }
        #endregion

        #region Properties

        public DateTime CreatedOn { get; set; }

        public DateTime ModifiedOn { get; set; }

        public DateTime? ValidOn { get; set; }

        public DateTime? ExpiredOn { get; set; }

        public Guid Id { get; set; }

        public string PanelUserID { get; set; }

        public string FirstName { get; set; }

        public string LastName { get; set; }

        public string Gender { get; set; }

        public DateTime? Birthday { get; set; }

        public double? Height { get; set; }        

        public string HairColor { get; set; }

        public string EyeColor { get; set; }

        public string EmergencyNumber { get; set; }
        public string Email { get; set; }

        public string PIN { get; set; }       

        public PoorQualityCase? PoorQualityFlag { get; set; }

        public int? BinNumber { get; set; }

        #endregion
    }
}
