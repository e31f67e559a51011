using System;
using System.Collections;
using System.Web.UI.WebControls;

namespace UtilityWeb
{
    /// <summary>
    /// GridView bound to one page of rows at a time: VirtualItemCount gives the number of rows of all
    /// pages, so the pager shows every page while the data source holds only the current one. (Mono's
    /// GridView has no VirtualItemCount/AllowCustomPaging, so the paging is done here.)
    /// </summary>
    public class PagingGridView : GridView
    {
        public new int VirtualItemCount
        {
            get { return ViewState["VirtualItemCount"] == null ? -1 : (int)ViewState["VirtualItemCount"]; }
            set { ViewState["VirtualItemCount"] = value; }
        }

        protected override int CreateChildControls(IEnumerable dataSource, bool dataBinding)
        {
            if (AllowPaging && VirtualItemCount >= 0 && dataSource != null)
                dataSource = new PageInVirtualList(dataSource, PageIndex * PageSize, VirtualItemCount, PageSize);
            return base.CreateChildControls(dataSource, dataBinding);
        }

        /// <summary>
        /// A list of VirtualItemCount rows whose rows from Start on are the page's rows. A page with fewer rows
        /// than the page size is the last one (the query has no rows after it), whatever the count said.
        /// </summary>
        private class PageInVirtualList : ICollection
        {
            private readonly ArrayList _page = new ArrayList();
            private readonly int _start;
            private readonly int _count;

            public PageInVirtualList(IEnumerable page, int start, int count, int pageSize)
            {
                foreach (object o in page) _page.Add(o);
                _start = start;
                _count = _page.Count < pageSize ? start + _page.Count : Math.Max(count, start + _page.Count);
            }

            public int Count { get { return _count; } }
            public bool IsSynchronized { get { return false; } }
            public object SyncRoot { get { return this; } }

            public void CopyTo(Array array, int index)
            {
                foreach (object o in this) array.SetValue(o, index++);
            }

            public IEnumerator GetEnumerator()
            {
                for (int i = 0; i < _count; i++)
                    yield return i >= _start && i < _start + _page.Count ? _page[i - _start] : null;
            }
        }
    }
}
