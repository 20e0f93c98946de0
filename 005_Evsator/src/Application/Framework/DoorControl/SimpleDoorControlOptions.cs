/*
 * Holds door-control settings: two on/off switches, an operator-prompt flag and a list of Wiegand
 * converters. The copy constructor makes a detached copy. It wraps each source converter in a new
 * SimpleWiegandConverter, so edits to one object's converters never reach the other's.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace Evsator.Application.Framework.DoorControl
{
    public class SimpleDoorControlOptions : IDoorControlOptions
    {
        #region Constructors
        public SimpleDoorControlOptions() { }
        /// <summary>
        /// A null source leaves every flag false and the converter list empty. A non-null source
        /// must expose a non-null WiegandConverters list.
        /// </summary>
        public SimpleDoorControlOptions(IDoorControlOptions other)
        {
            if (other != null)
            {
                foreach (var wiegandConverter in other.WiegandConverters)
                    wiegandConverters.Add(new SimpleWiegandConverter(wiegandConverter));
                promptOperator = other.PromptOperator;
                useDoorControl = other.UseDoorControl;
                useDoorControlInRegistrationMode = other.UseDoorControlInRegistrationMode;
            }
        }
        #endregion Constructors

        #region Members
        bool promptOperator;
        bool useDoorControl;
        bool useDoorControlInRegistrationMode;
        readonly IList<IWiegandConverter> wiegandConverters = new List<IWiegandConverter>();
        #endregion Members

        #region IDoorControlOptions Members

        public bool UseDoorControl
        {
            get { return this.useDoorControl; }
            set { this.useDoorControl = value; }
        }

        public bool UseDoorControlInRegistrationMode
        {
            get { return this.useDoorControlInRegistrationMode; }
            set { this.useDoorControlInRegistrationMode = value; }
        }

        /// <summary>
        /// There is no setter: the list is created once with the object, and callers add or remove
        /// converters in place.
        /// </summary>
        public IList<IWiegandConverter> WiegandConverters
        {
            get { return this.wiegandConverters; }
        }

        public bool PromptOperator
        {
            get { return this.promptOperator; }
            set { this.promptOperator = value; }
        }

        #endregion
    }
}
