using System;
using System.Collections.Generic;
using System.Linq;
using x9View.Fields;

namespace x9View
{
    /// <summary>
    /// A node of the file tree (file, cash letter, bundle, item). Components holds its records and
    /// child nodes in file order.
    /// </summary>
    public class x9Obj
    {
        private readonly List<object> m_components = new List<object>();

        public x9Obj Parent { get; internal set; }
        public string Name { get; internal set; }
        public bool IsDeleted { get; private set; }
        /// <summary>1-based position among the nodes of its kind in the file.</summary>
        public int Index { get; internal set; }

        public List<object> Components { get { return m_components; } }

        public IEnumerable<BaseRecord> Records { get { return m_components.OfType<BaseRecord>(); } }

        public IEnumerable<x9Obj> Children { get { return m_components.OfType<x9Obj>(); } }

        internal void Add(object component)
        {
            m_components.Add(component);
            var rec = component as BaseRecord;
            if (rec != null) rec.Owner = this;
            else ((x9Obj)component).Parent = this;
        }

        internal BaseRecord Record(string type)
        {
            return Records.FirstOrDefault(r => r.Type == type);
        }

        /// <summary>All items below this node, deleted ones included.</summary>
        internal IEnumerable<x9Item> Items
        {
            get { return this is x9Item ? new[] { (x9Item)this } : Children.SelectMany(c => c.Items); }
        }

        /// <summary>The total of the items below, or the item's own amount.</summary>
        public virtual x9Amount Amount
        {
            get { return new x9Amount(Items.Where(i => !i.IsDeleted && !i.IsCredit).Sum(i => (decimal)i.Amount)); }
        }

        /// <summary>Marks this node and everything below it deleted; a save leaves them out.</summary>
        public void Delete()
        {
            IsDeleted = true;
            foreach (x9Obj child in Children) child.Delete();
        }

        /// <summary>Undeletes this node, everything below it and the nodes above it.</summary>
        public void Restore()
        {
            for (x9Obj p = Parent; p != null; p = p.Parent) p.IsDeleted = false;
            Undelete();
        }

        private void Undelete()
        {
            IsDeleted = false;
            foreach (x9Obj child in Children) child.Undelete();
        }
    }

    public class x9File : x9Obj
    {
        public bool IsCanadian { get; internal set; }

        private BaseRecord Control { get { return Record("99"); } }

        public bool HasAmount { get { return Control != null; } }
        public override x9Amount Amount { get { return HasAmount ? x9Amount.FromText(Control[4].Text) : base.Amount; } }
        public bool HasDebitAmount { get { return Items.Any(i => !i.IsCredit); } }
        public x9Amount DebitAmount { get { return base.Amount; } }
        public bool HasCreditAmount { get { return Items.Any(i => i.IsCredit); } }
        public x9Amount CreditAmount { get { return new x9Amount(Items.Where(i => i.IsCredit && !i.IsDeleted).Sum(i => (decimal)i.Amount)); } }
        public x9Date CreateDate { get { var h = Record("01"); return new x9Date(h == null ? "" : h[5].Text); } }
        public x9Time CreateTime { get { var h = Record("01"); return new x9Time(h == null ? "" : h[6].Text); } }
    }

    public class x9CashLetter : x9Obj
    {
    }

    public class x9Bundle : x9Obj
    {
    }

    /// <summary>
    /// An item: its check detail, return or credit record with its addenda and images.
    /// </summary>
    public class x9Item : x9Obj
    {
        /// <summary>Position of the item within its bundle, 1-based.</summary>
        public int BundleItemIndex { get; internal set; }

        internal BaseRecord Detail { get { return Records.First(); } }
        public bool IsCredit { get { return Detail.Type == "61"; } }

        public override x9Amount Amount
        {
            get
            {
                switch (Detail.Type)
                {
                    case "25": return x9Amount.FromText(Detail[6].Text);
                    case "31": return x9Amount.FromText(Detail[4].Text);
                    case "61": return x9Amount.FromText(Detail[5].Text);
                }
                return new x9Amount(0m);
            }
        }

        public string ECE
        {
            get
            {
                switch (Detail.Type)
                {
                    case "25": return Detail[7].Text.Trim();
                    case "31": return Detail[9].Text.Trim();
                    case "61": return Detail[6].Text.Trim();
                }
                return "";
            }
        }
    }
}
