// Stand-in for the AjaxControlToolkit controls the web site uses (Accordion, ComboBox). It renders
// plain HTML: the accordion is a panel of its child controls, the combo box is a text box with a
// list of suggestions (an HTML datalist), whose typed or picked text comes back in Text.
using System.Web.UI;
using System.Web.UI.WebControls;

namespace AjaxControlToolkit
{
    /// <summary>Panel whose SelectedIndex (-1 = none open) is kept across postbacks.</summary>
    [ParseChildren(false), PersistChildren(true)]
    public class Accordion : Panel
    {
        public int SelectedIndex
        {
            get { return ViewState["SelectedIndex"] == null ? 0 : (int)ViewState["SelectedIndex"]; }
            set { ViewState["SelectedIndex"] = value; }
        }

        public string HeaderCssClass { get; set; }
        public string HeaderSelectedCssClass { get; set; }
        public string ContentCssClass { get; set; }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute("data-selected-index", SelectedIndex.ToString());
            base.AddAttributesToRender(writer);
        }
    }

    /// <summary>Text box with a drop-down list of items; Text is what the user typed or picked.</summary>
    [ParseChildren(true, "Items")]
    public class ComboBox : TextBox
    {
        private readonly ListItemCollection _items = new ListItemCollection();

        [PersistenceMode(PersistenceMode.InnerDefaultProperty)]
        public ListItemCollection Items
        {
            get { return _items; }
        }

        /// <summary>The typed or picked text; an item marked Selected (as a list control selects it) is the picked one.</summary>
        public override string Text
        {
            get
            {
                foreach (ListItem item in _items)
                    if (item.Selected) return item.Value;
                return base.Text;
            }
            set
            {
                foreach (ListItem item in _items)
                    item.Selected = false;
                base.Text = value;
            }
        }

        public int SelectedIndex
        {
            get
            {
                for (int i = 0; i < _items.Count; i++)
                    if (_items[i].Value == Text) return i;
                return -1;
            }
            set { Text = value >= 0 && value < _items.Count ? _items[value].Value : string.Empty; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute("list", ClientID + "_list");
            base.AddAttributesToRender(writer);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            base.Render(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID + "_list");
            writer.RenderBeginTag("datalist");
            foreach (ListItem item in _items)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Value);
                foreach (string key in item.Attributes.Keys)
                    writer.AddAttribute(key, item.Attributes[key]);
                writer.RenderBeginTag("option");
                writer.WriteEncodedText(item.Text);
                writer.RenderEndTag();
            }
            writer.RenderEndTag();
        }
    }
}
