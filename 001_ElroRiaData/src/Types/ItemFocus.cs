/*
 * Groups four optional focus values for an item. The constructor sets each to null, meaning "not
 * set", which is distinct from an enum member such as ImageFocus.None.
 */
namespace ElroRia.Data.Types
{
    public class ItemFocus
    {
        public ImageFocus? ImageFocus
        {
            get;
            set;
        }

        public MicrFocus? MicrFocus
        {
            get;
            set;
        }

        public AmountFocus? AmountFocus
        {
            get;
            set;
        }

        public ErrorFocus? ErrorFocus
        {
            get;
            set;
        }

        public ItemFocus()
        {
            ImageFocus = null;
            MicrFocus = null;
            AmountFocus = null;
            ErrorFocus = null;
        }
    }
}
