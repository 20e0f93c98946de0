/*
 * Exposes the certificate manager's schedule, badge-update, grace-period and email-alert settings
 * as properties that read and write the child controls directly, so the controls themselves hold
 * the values. Event handlers keep dependent controls enabled or disabled: the schedule radio
 * buttons switch between the fixed-time check boxes and the interval spinner, the badge check box
 * gates the grace-period check box, and that box gates its hour spinner. The SuspendBadge and
 * EnableEmailAlerts setters call their handlers directly, so enabling is refreshed even when the
 * checked value does not change. The Test button sends a real email with SmtpClient and shows the
 * outcome in a read-only text box.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net.Mail;
using System.Windows.Forms;
using Evsator.Applications.Verification.Helpers;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification
{
    public partial class CertificateMgrParmsConfig : UserControl
    {
        /// <summary>
        /// Both flags are kept here because the badge check box's Enabled is their OR, so neither
        /// flag can be read back from the control alone.
        /// </summary>
        private bool mCanActivateCredential = true;
        private bool mCanDeactivateCredential = true;

        /// <summary>
        /// cstr
        /// </summary>
        public CertificateMgrParmsConfig()
        {
            // Must run before any property is used, since every property reads or writes a child
            // control.
            InitializeComponent();
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool CanActivateCredential
        {
            // Returns the combined enabled state, not the stored flag: with activate false and
            // deactivate true this getter still returns true.
            get { return checkBoxSuspendBadge.Enabled; }
            set
            {
                mCanActivateCredential = value;
                // Example: setting this to false while CanDeactivateCredential is true leaves the
                // box enabled; it is disabled only when both flags are false.
                checkBoxSuspendBadge.Enabled = mCanActivateCredential || mCanDeactivateCredential;
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool CanDeactivateCredential
        {
            get { return checkBoxSuspendBadge.Enabled; }
            set
            {
                mCanDeactivateCredential = value;
                checkBoxSuspendBadge.Enabled = mCanActivateCredential || mCanDeactivateCredential;
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool Schedule
        {
            get { return radioButtonSchedule.Checked; }
            set
            {
                // Both buttons are set because setting Checked to false on one radio button does
                // not check the other, which would leave neither selected.
                radioButtonSchedule.Checked = value;
                radioButtonInterval.Checked = !value;
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int Interval
        {
            // The spinner's Value is a decimal; Convert.ToInt32 turns it into an int for callers.
            get { return Convert.ToInt32(numericUpDownIntervalHours.Value); }
            set { numericUpDownIntervalHours.SetBoundedValue(value); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IList<DateTime> Times
        {
            get
            {
                // A new list is built on each read, in the fixed order 00:00 to 20:00 followed by
                // the user-defined time; the fixed entries use the date 1970-01-01 because only
                // the hour is used by the matching in the setter.
                var times = new List<DateTime>();
                if (checkBox0000.Checked) times.Add(new DateTime(1970, 1, 1, 0, 0, 0));
                if (checkBox0400.Checked) times.Add(new DateTime(1970, 1, 1, 4, 0, 0));
                if (checkBox0800.Checked) times.Add(new DateTime(1970, 1, 1, 8, 0, 0));
                if (checkBox1200.Checked) times.Add(new DateTime(1970, 1, 1, 12, 0, 0));
                if (checkBox1600.Checked) times.Add(new DateTime(1970, 1, 1, 16, 0, 0));
                if (checkBox2000.Checked) times.Add(new DateTime(1970, 1, 1, 20, 0, 0));
                if (checkBoxOther.Checked) times.Add(OtherTime);
                return times;
            }
            set
            {
                // Only checks boxes, never clears them, so boxes already checked stay checked.
                // Example: 04:00 and 13:30 check the 04:00 box, then the user-defined box with
                // 13:30.
                foreach (DateTime time in value)
                {
                    // Seconds are not compared, so 08:00:30 still selects the 08:00 box.
                    if (time.Minute == 0)
                    {
                        switch (time.Hour)
                        {
                            case 0:
                                checkBox0000.Checked = true;
                                // continue moves to the next time so a matched hour skips the
                                // user-defined fallback below.
                                continue;
                            case 4:
                                checkBox0400.Checked = true;
                                continue;
                            case 8:
                                checkBox0800.Checked = true;
                                continue;
                            case 12:
                                checkBox1200.Checked = true;
                                continue;
                            case 16:
                                checkBox1600.Checked = true;
                                continue;
                            case 20:
                                checkBox2000.Checked = true;
                                continue;
                        }
                    }

                    // Reached for any time with non-zero minutes or an hour outside the six fixed
                    // slots; with several such times each overwrites OtherTime, so the last one
                    // wins.
                    checkBoxOther.Checked = true;
                    OtherTime = time;
                }
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool AutoSchedule
        {
            get { return checkBoxAutoSchedule.Checked; }
            set { checkBoxAutoSchedule.Checked = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool SuspendBadge
        {
            get { return checkBoxSuspendBadge.Checked; }
            // Calling the handler directly refreshes the grace-period controls even when Checked
            // did not change and no event fired; the handler ignores its arguments, so nulls are
            // fine.
            set { checkBoxSuspendBadge.Checked = value; checkBoxSuspendBadge_CheckStateChanged(null, null); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnableGracePeriod
        {
            get { return checkBoxGracePeriod.Checked; }
            set { checkBoxGracePeriod.Checked = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int GracePeriodHours
        {
            get { return Convert.ToInt32(numericUpDownGracePeriodHours.Value); }
            set { numericUpDownGracePeriodHours.SetBoundedValue(value); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        private DateTime OtherTime
        {
            // Returns the picker's full DateTime, including its date part, although the picker
            // shows only HH:mm.
            get { return dateTimePicker.Value; }
            set { dateTimePicker.Value = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EnableEmailAlerts
        {
            get { return checkBoxEnableEmail.Checked; }
            // Same direct call as SuspendBadge, so the email fields follow the check box even when
            // its value is unchanged.
            set { checkBoxEnableEmail.Checked = value; checkBoxEnableEmail_CheckedChanged(null, null); }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string SmtpServer
        {
            get { return textBoxSmtpServer.Text; }
            set { textBoxSmtpServer.Text = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string Recipients
        {
            get { return textBoxRecipients.Text; }
            set { textBoxRecipients.Text = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string FromAddress
        {
            get { return textBoxFromAddress.Text; }
            set { textBoxFromAddress.Text = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool EmailInBatch
        {
            // True means "Once per session" is selected; the setter assigns both buttons for the
            // same reason as Schedule.
            get { return radioButtonPerSession.Checked; }
            set { radioButtonPerSession.Checked = value; radioButtonPerEvent.Checked = !value; }
        }


        private void checkBoxOther_CheckedChanged(object sender, EventArgs e)
        {
            // ScheduleTypeChanged later sets the picker's Enabled from the schedule radio button
            // alone, without consulting this box.
            dateTimePicker.Enabled = checkBoxOther.Checked;
        }

        private void checkBoxEnableEmail_CheckedChanged(object sender, EventArgs e)
        {
            // The enable check box itself is not included, so the user can always turn alerts back
            // on.
            smtpServerAddressLabel.Enabled = checkBoxEnableEmail.Checked;
            textBoxSmtpServer.Enabled = checkBoxEnableEmail.Checked;
            originatingEmailAddressLabel.Enabled = checkBoxEnableEmail.Checked;
            textBoxFromAddress.Enabled = checkBoxEnableEmail.Checked;
            emailRecipientsLabel.Enabled = checkBoxEnableEmail.Checked;
            textBoxRecipients.Enabled = checkBoxEnableEmail.Checked;
            sendEmailAlertsLabel.Enabled = checkBoxEnableEmail.Checked;
            radioButtonPerEvent.Enabled = checkBoxEnableEmail.Checked;
            radioButtonPerSession.Enabled = checkBoxEnableEmail.Checked;
            textBoxEmailTestStatus.Enabled = checkBoxEnableEmail.Checked;
            buttonEmailTest.Enabled = checkBoxEnableEmail.Checked;
        }

        private void buttonEmailTest_Click(object sender, EventArgs e)
        {
            try
            {
                // Send runs synchronously on the UI thread, so the control waits until the server
                // answers or the call fails.
                string subject = AppFramework.ApplicationProduct + " test email";
                string message = "Congratulations!  This email was successfully sent from " +
                    AppFramework.ApplicationProduct + " as a test email alert.";
                SmtpClient smtp = new SmtpClient(SmtpServer);
                // This Send overload takes the recipients as one comma-separated string, matching
                // the recipients label.
                smtp.Send(FromAddress, Recipients, subject, message);
                textBoxEmailTestStatus.ForeColor = System.Drawing.Color.Green;
                textBoxEmailTestStatus.Text = "Successfully sent test email";
            }
            catch (Exception ex)
            {
                // Any failure from building the client or sending, including malformed addresses,
                // is shown as its message in red instead of propagating.
                textBoxEmailTestStatus.ForeColor = System.Drawing.Color.Red;
                textBoxEmailTestStatus.Text = ex.Message;
            }
        }

        /// <summary>
        /// Moving the selection raises CheckedChanged on both radio buttons, so ScheduleTypeChanged
        /// can run twice; it only copies states, so repeated calls give the same result.
        /// </summary>
        private void radioButtonSchedule_CheckedChanged(object sender, EventArgs e)
        {
            ScheduleTypeChanged();
        }

        private void radioButtonInterval_CheckedChanged(object sender, EventArgs e)
        {
            ScheduleTypeChanged();
        }

        private void ScheduleTypeChanged()
        {
            checkBox0000.Enabled = radioButtonSchedule.Checked;
            checkBox0400.Enabled = radioButtonSchedule.Checked;
            checkBox0800.Enabled = radioButtonSchedule.Checked;
            checkBox1200.Enabled = radioButtonSchedule.Checked;
            checkBox1600.Enabled = radioButtonSchedule.Checked;
            checkBox2000.Enabled = radioButtonSchedule.Checked;
            checkBoxOther.Enabled = radioButtonSchedule.Checked;
            dateTimePicker.Enabled = radioButtonSchedule.Checked;
            checkBoxAutoSchedule.Enabled = radioButtonSchedule.Checked;
            // Interval controls follow the other radio button; if neither button is checked, both
            // groups end up disabled.
            numericUpDownIntervalHours.Enabled = radioButtonInterval.Checked;
            labelHours.Enabled = radioButtonInterval.Checked;
        }

        private void checkBoxSuspendBadge_CheckStateChanged(object sender, EventArgs e)
        {
            // The spinner and label assignments below are superseded by the last two lines, which
            // enable them only when both the badge and grace-period boxes are checked.
            checkBoxGracePeriod.Enabled = checkBoxSuspendBadge.Checked;
            numericUpDownGracePeriodHours.Enabled = checkBoxSuspendBadge.Checked;
            labelGracePeriodHours.Enabled = checkBoxSuspendBadge.Checked;
            numericUpDownGracePeriodHours.Enabled = checkBoxSuspendBadge.Checked && checkBoxGracePeriod.Checked;
            labelGracePeriodHours.Enabled = checkBoxSuspendBadge.Checked && checkBoxGracePeriod.Checked;
        }

        private void checkBoxGracePeriod_CheckedChanged(object sender, EventArgs e)
        {
            // Same rule as the end of the badge handler, so a change to either box brings the
            // spinner and label to the same state.
            numericUpDownGracePeriodHours.Enabled = checkBoxSuspendBadge.Checked && checkBoxGracePeriod.Checked;
            labelGracePeriodHours.Enabled = checkBoxSuspendBadge.Checked && checkBoxGracePeriod.Checked;
        }
    }
}
