// Stand-in for the platform's dual list box: the available and the selected items side by side,
// with buttons that raise events naming the items to move (the page moves them and binds again).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.UI.WebControls
{
    public partial class DualListBox : CompositeControl
    {
        private ListBox _available;
        private ListBox _selected;

        public event DualListBoxEventHandler AddButtonClick;
        public event EventHandler AddAllButtonClick;
        public event DualListBoxEventHandler RemoveButtonClick;

        public object AvailableDataSource { get; set; }

        public object SelectedDataSource { get; set; }

        public string DataTextField { get; set; }

        public string DataValueField { get; set; }

        public string LocalResourceFile { get; set; }

        public override void DataBind()
        {
            EnsureChildControls();
            Bind(_available, AvailableDataSource);
            Bind(_selected, SelectedDataSource);
        }

        protected override void CreateChildControls()
        {
            Controls.Clear();
            _available = new ListBox {ID = "Available", SelectionMode = ListSelectionMode.Multiple, Rows = 6};
            _selected = new ListBox {ID = "Selected", SelectionMode = ListSelectionMode.Multiple, Rows = 6};
            Controls.Add(_available);
            Controls.Add(Button("AddButton", "Add", (s, e) => Raise(AddButtonClick, _available)));
            Controls.Add(Button("AddAllButton", "Add All", (s, e) =>
                                                                 {
                                                                     if (AddAllButtonClick != null)
                                                                     {
                                                                         AddAllButtonClick(this, EventArgs.Empty);
                                                                     }
                                                                 }));
            Controls.Add(Button("RemoveButton", "Remove", (s, e) => Raise(RemoveButtonClick, _selected)));
            Controls.Add(_selected);
        }

        private LinkButton Button(string id, string text, EventHandler click)
        {
            string localized = LocalResourceFile == null ? null : Localization.GetString(id + ".Text", LocalResourceFile);
            var button = new LinkButton {ID = id, Text = string.IsNullOrEmpty(localized) ? text : localized, CausesValidation = false};
            button.Click += click;
            return button;
        }

        private void Raise(DualListBoxEventHandler handler, ListBox from)
        {
            List<string> items = from.Items.Cast<ListItem>().Where(i => i.Selected).Select(i => i.Value).ToList();
            if (handler != null)
            {
                handler(this, new DualListBoxEventArgs {Items = items.Count > 0 ? items : null});
            }
        }

        private void Bind(ListBox list, object dataSource)
        {
            if (dataSource == null)
            {
                return;
            }
            list.DataTextField = DataTextField;
            list.DataValueField = DataValueField;
            list.DataSource = dataSource;
            list.DataBind();
        }
    }
}
