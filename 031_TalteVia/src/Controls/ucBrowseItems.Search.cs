using System.Collections.Generic;
using GaltaVia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

public partial class ucBrowseItems
{
    /// <summary>
    /// Lists the items a search page found (X9FindReturn, AMP_X9FindDocument): counts the matches and
    /// shows them through the paged list. limitSearch is the page's file limit selection, which the
    /// criteria already hold.
    /// </summary>
    public void DisplayItems(List<ItemDetailCriteria> cList, int limitSearch)
    {
        long count = Globals.NewX9Query().CountItemDetail(new QueryOptions(), cList, _showItemType);
        DisplayItems(cList, (int)count, null, null);
    }
}
