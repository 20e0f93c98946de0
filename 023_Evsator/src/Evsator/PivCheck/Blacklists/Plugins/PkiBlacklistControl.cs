using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Evsator.Application.Framework;
using Evsator.PivCheck.Blacklists.Plugins.Properties;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// The plug-in's settings panel: the validation model, the OCSP responders (in the order they
    /// are asked) and the SCVP servers, edited through the OCSP and SCVP dialogs. The other
    /// settings of the stored PKIConfigInfo are written back as they were read.
    /// </summary>
    public class PkiBlacklistControl : BlacklistControlBase
    {
        private PKIConfigInfo _PkiConfigInfo = new PKIConfigInfo();
        private readonly ComboBox _PkiModelComboBox = new ComboBox { Name = "_PkiModelComboBox", DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
        private readonly ListView _OcspListView = NewListView("_OcspListView", "OCSP responder or repeater");
        private readonly ListView _ScvpListView = NewListView("_ScvpListView", "SCVP server");

        public PkiBlacklistControl()
        {
            _PkiModelComboBox.Items.AddRange(new object[] { PKIModels.CpvOnly, PKIModels.CpvPlusOcsp, PKIModels.ScvpOnly });
            var layout = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, RowCount = 3 };
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.RowStyles.Add(new RowStyle(SizeType.Percent, 50));
            layout.RowStyles.Add(new RowStyle(SizeType.Percent, 50));
            layout.Controls.Add(_PkiModelComboBox, 0, 0);
            layout.Controls.Add(_OcspListView, 0, 1);
            layout.Controls.Add(Buttons(
                NewButton("_OcspAddButton", "Add...", null, delegate { EditOcsp(null); }),
                NewButton("_OcspModifyButton", "Modify...", null, delegate { EditOcsp(Selected(_OcspListView)); }),
                NewButton("_OcspRemoveButton", "Remove", null, delegate { Remove(_OcspListView); }),
                NewButton("_OcspUpButton", "", Resources.Arrow_Up, delegate { Move(_OcspListView, -1); }),
                NewButton("_OcspDownButton", "", Resources.Arrow_Down, delegate { Move(_OcspListView, 1); })), 1, 1);
            layout.Controls.Add(_ScvpListView, 0, 2);
            layout.Controls.Add(Buttons(
                NewButton("_ScvpAddButton", "Add...", null, delegate { EditScvp(null); }),
                NewButton("_ScvpModifyButton", "Modify...", null, delegate { EditScvp(Selected(_ScvpListView)); }),
                NewButton("_ScvpRemoveButton", "Remove", null, delegate { Remove(_ScvpListView); })), 1, 2);
            Controls.Add(layout);
        }

        public override void ReadBlacklistConfig(IConfigurationSerializer configurationSerializer)
        {
            _PkiConfigInfo = configurationSerializer.Get<PKIConfigInfo>(PkiPlugin.PkiConfigKey) ?? new PKIConfigInfo();
            _PkiModelComboBox.SelectedItem = _PkiConfigInfo.PkiModel;
            _OcspListView.Items.Clear();
            foreach (var ocsp in _PkiConfigInfo.OcspList)
                _OcspListView.Items.Add(NewItem(ocsp.Address, ocsp.Enabled, ocsp));
            _ScvpListView.Items.Clear();
            foreach (var scvp in _PkiConfigInfo.ScvpList ?? new List<ScvpConfig>())
                _ScvpListView.Items.Add(NewItem(scvp.ScvpServer, scvp.Enabled, scvp));
        }

        public override void WriteBlacklistConfig(IConfigurationSerializer configurationSerializer)
        {
            if (_PkiModelComboBox.SelectedItem != null)
                _PkiConfigInfo.PkiModel = (PKIModels)_PkiModelComboBox.SelectedItem;
            var ocspList = new List<OcspConfigInfo>();
            foreach (ListViewItem item in _OcspListView.Items)
            {
                var ocsp = (OcspConfigInfo)item.Tag;
                ocspList.Add(new OcspConfigInfo(ocsp.Address, ocsp.GenerateNonce, ocsp.ValidateResponseSignature, item.Checked, ocsp.AiaLookup, ocsp.Timeout));
            }
            _PkiConfigInfo.OcspList = ocspList;
            var scvpList = new List<ScvpConfig>();
            foreach (ListViewItem item in _ScvpListView.Items)
            {
                var scvp = (ScvpConfig)item.Tag;
                scvp.Enabled = item.Checked;
                scvpList.Add(scvp);
            }
            _PkiConfigInfo.ScvpList = scvpList;
            configurationSerializer.Set(PkiPlugin.PkiConfigKey, _PkiConfigInfo);
        }

        /// <summary>Shows a dialog of this panel; the OCSP and SCVP edits go through it.</summary>
        protected virtual DialogResult ShowDialog(Form dialog)
        {
            return dialog.ShowDialog(this);
        }

        private void EditOcsp(ListViewItem item)
        {
            var ocsp = item == null ? new OcspConfigInfo("", true, true, true, false, 5) : (OcspConfigInfo)item.Tag;
            using (var dialog = new OcspAddOrModifyDialog())
            {
                dialog.RepeaterOrResponderUri = ocsp.AiaLookup ? PKIConfigInfo.LookupAiaText : ocsp.Address;
                dialog.GenerateNonce = ocsp.GenerateNonce;
                dialog.ValidateResponseSignature = ocsp.ValidateResponseSignature;
                dialog.Timeout = ocsp.Timeout;
                if (ShowDialog(dialog) != DialogResult.OK)
                    return;
                ocsp = new OcspConfigInfo(ocsp.AiaLookup ? ocsp.Address : dialog.RepeaterOrResponderUri, dialog.GenerateNonce,
                                          dialog.ValidateResponseSignature, ocsp.Enabled, ocsp.AiaLookup, dialog.Timeout);
            }
            if (item == null)
                item = _OcspListView.Items.Insert(Math.Max(0, _OcspListView.Items.Count - 1), NewItem("", true, null));
            item.Text = ocsp.Address;
            item.Tag = ocsp;
        }

        private void EditScvp(ListViewItem item)
        {
            var scvp = item == null ? new ScvpConfig { Enabled = true } : (ScvpConfig)item.Tag;
            using (var dialog = new ScvpAddOrModifyDialog())
            {
                dialog.ScvpConfig = scvp;
                if (ShowDialog(dialog) != DialogResult.OK)
                    return;
                var edited = dialog.ScvpConfig;
                edited.Enabled = scvp.Enabled;
                scvp = edited;
            }
            if (item == null)
                item = _ScvpListView.Items.Add(NewItem("", true, null));
            item.Text = scvp.ScvpServer;
            item.Tag = scvp;
        }

        private static void Remove(ListView listView)
        {
            var item = Selected(listView);
            // The AIA lookup entry stays; it can only be switched off.
            if (item != null && !(item.Tag is OcspConfigInfo && ((OcspConfigInfo)item.Tag).AiaLookup))
                listView.Items.Remove(item);
        }

        private static void Move(ListView listView, int step)
        {
            var item = Selected(listView);
            if (item == null || item.Index + step < 0 || item.Index + step >= listView.Items.Count)
                return;
            int index = item.Index + step;
            listView.Items.Remove(item);
            listView.Items.Insert(index, item);
            item.Selected = true;
        }

        private static ListViewItem Selected(ListView listView)
        {
            return listView.SelectedItems.Count > 0 ? listView.SelectedItems[0] : null;
        }

        private static ListViewItem NewItem(string text, bool enabled, object tag)
        {
            return new ListViewItem(text) { Checked = enabled, Tag = tag };
        }

        private static ListView NewListView(string name, string header)
        {
            var listView = new ListView { Name = name, View = View.Details, CheckBoxes = true, FullRowSelect = true, MultiSelect = false, HideSelection = false, Dock = DockStyle.Fill };
            listView.Columns.Add(header, 300);
            return listView;
        }

        private static Button NewButton(string name, string text, System.Drawing.Image image, EventHandler click)
        {
            var button = new Button { Name = name, Text = text, Image = image, AutoSize = true };
            button.Click += click;
            return button;
        }

        private static Control Buttons(params Button[] buttons)
        {
            var panel = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true };
            panel.Controls.AddRange(buttons);
            return panel;
        }
    }
}
