// Stand-in for ObjectListView (BrightIdeasSoftware), which no package registry here serves:
// FastObjectListView and OLVColumn over a plain Windows Forms ListView, holding only the members
// that BRIDATOR.Sbrowser.IO's RefreshFilesUI uses. Rows are plain ListViewItems whose Tag is the
// model object; each column's text is read from the model property named by AspectName.
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace BrightIdeasSoftware
{
    public class OLVColumn : ColumnHeader
    {
        public string AspectName { get; set; }

        internal string GetStringValue(object rowObject)
        {
            if (rowObject == null || string.IsNullOrEmpty(AspectName))
                return string.Empty;
            var property = rowObject.GetType().GetProperty(AspectName);
            object value = property == null ? null : property.GetValue(rowObject, null);
            return value == null ? string.Empty : value.ToString();
        }
    }

    public class FastObjectListView : ListView, ISupportInitialize
    {
        private readonly List<OLVColumn> _allColumns = new List<OLVColumn>();

        public List<OLVColumn> AllColumns
        {
            get { return _allColumns; }
        }

        public bool ShowImagesOnSubItems { get; set; }

        /// <summary>
        /// Recorded only: the rows are always held as real items, so the ListView itself never
        /// runs in virtual mode.
        /// </summary>
        public new bool VirtualMode { get; set; }

        public void SetObjects(IEnumerable collection)
        {
            BeginUpdate();
            try
            {
                Items.Clear();
                if (collection != null)
                {
                    foreach (object rowObject in collection)
                        Items.Add(CreateItem(rowObject));
                }
            }
            finally
            {
                EndUpdate();
            }
        }

        public IList CheckedObjects
        {
            get
            {
                ArrayList objects = new ArrayList();
                foreach (ListViewItem item in Items)
                {
                    if (item.Checked)
                        objects.Add(item.Tag);
                }
                return objects;
            }
        }

        public void CheckAll()
        {
            SetAllChecked(true);
        }

        public void UncheckAll()
        {
            SetAllChecked(false);
        }

        void ISupportInitialize.BeginInit()
        {
        }

        void ISupportInitialize.EndInit()
        {
        }

        private void SetAllChecked(bool value)
        {
            foreach (ListViewItem item in Items)
                item.Checked = value;
        }

        private ListViewItem CreateItem(object rowObject)
        {
            ListViewItem item = new ListViewItem();
            item.Tag = rowObject;
            for (int i = 0; i < Columns.Count; i++)
            {
                OLVColumn column = Columns[i] as OLVColumn;
                string text = column == null ? string.Empty : column.GetStringValue(rowObject);
                if (i == 0)
                    item.Text = text;
                else
                    item.SubItems.Add(text);
            }
            return item;
        }
    }
}
