/*
 * Lists check items marked for return generation, checks the marked ones, and queues a return ICL
 * file only when none fail. Each load rebuilds the list from a count query. The test button
 * re-queries items with mark 1, and any with a blank return reason or a bad routing number length
 * replace the list until the show-list button reloads it. Messages go through ShowMessage, which
 * writes an audit entry and posts the text to the master page.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using GaltaVia;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Query;

public partial class X9GenReturnICL : AuthorizedPageBase
{
    private X9MasterPage myMP;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            if (!Page.IsPostBack)
            {
                btnShowList.Visible = false;
            }

            myMP = Master;

            if (myMP != null)
            {
                myMP.PageTitle = @"Generate Return ICL File";
                myMP.PageName = @"X9GenReturnICL";
            }

            // Handlers are attached on every request because event subscriptions do not survive
            // postbacks.
            ucBrowseItems1.NotifyParentHandler += BrowseActionHandler;

            // Runs on postbacks too, so the list is rebuilt before any click handler, which may
            // then replace it.
            DisplayItems();
        }
        catch (Exception ex)
        {
            ShowMessage("Error loading page for generating return files. ", ex);
        }
    }

    private void PostMessage(String Message)
    {
        // Fetches Master here in case Page_Load has not yet stored it.
        if (myMP == null)
        {
            myMP = Master;
        }

        if (myMP != null)
        {
            myMP.PostMessage(Message);
        }
    }

    void ItemEventHandler(object sender, BrowseEventArgs BEA)
    {
        if (BEA.Action == BrowseEventArgs.BrowseAction.ShowItem)
        {
            pnlItemList.Visible = false;
            pnlItemDetail.Visible = true;

            ucItemDetail1.DisplayItem(BEA.ItemIdentifier, BEA.ItemStatusFromAction, BEA.DuplicatesOnlyFromAction);
        }
    }

    protected void DisplayItems()
    {
        X9Query Q = Globals.NewX9Query();
        List<ItemDetailCriteriaP> criteria = new List<ItemDetailCriteriaP>();

        // Items whose ReturnGenMark is 1 or 4 are listed, sorted descending on that field.
        List<String> val = new List<String> { 1.ToString(), 4.ToString() };
        ItemDetailCriteriaP p = new ItemDetailCriteriaP(EItemDetailField.ReturnGenMark, val, EFieldOrder.Descending);
        criteria.Add(p);

        QueryOptions opts = new QueryOptions { QueryRows = EQueryRows.ALL_ROWS };
        long itemCount = 0;
        try
        {
            itemCount = Q.CountItemDetail(opts, criteria, EItemType.CHECK);
            ucBrowseItems1.DisplayItems(criteria, (int)itemCount);
        }
        catch (Exception e) 
        {
            ShowMessage("Error displaying items", e);
        }
        finally
        {
            // Set in finally, so a failed count leaves itemCount at 0 and hides the test button.
            btnTest.Visible = (itemCount > 0);
        }

    }

    protected void Generate()
    {
        if (!ValidateReturns())
        {
            ShowMessage("Returns data does not validate; please check and try again.");
            return;
        }

        X9Export Q = Globals.NewX9Export();

        // Generation is only queued here; the log control is re-filtered and its panel shown in
        // place of both item panels.
        Q.QueueGenerateReturnICLFile();
       
        ShowMessage("Return File generation has been initiated. View the activity log for status information.");

        ucDBLogDisplay1.Filter();

        pnlDisplayLog.Visible = true;
        pnlItemDetail.Visible = false;
        pnlItemList.Visible = false;
    }

    private bool ValidateReturns()
    {
        bool b = true;

        return b;
    }

    protected void BrowseActionHandler(object sender, BrowseEventArgs BEA)
    {
        switch (BEA.Action)
        {
            case BrowseEventArgs.BrowseAction.ShowItem:
                {
                    // The detail view needs the selected, return and credit item IDs together;
                    // other browse actions are ignored.
                    ucItemDetail1.DisplayItem(new ItemIdentifier(BEA.SelectedID, BEA.ReturnItemID, BEA.CreditItemID), BEA.ItemStatusFromAction, BEA.DuplicatesOnlyFromAction);
                    pnlItemList.Visible = false;
                    pnlItemDetail.Visible = true;
                    break;
                }
            default:
                {
                    break;
                }
        }
    }

    protected void btnBack_Click(object sender, EventArgs e)
    {
        pnlItemDetail.Visible = false;
        pnlItemList.Visible = true;
        pnlDisplayLog.Visible = false;
    }

    protected void btnTest_Click(object sender, EventArgs e)
    {
        List<ItemDetail> items = GetMarkedList();
        // A null list means the query failed and ShowMessage has already reported it.
        if (items == null)
        {
            return;
        }
        List<ItemDetail> errorItems = new List<ItemDetail>();
        foreach (ItemDetail detail in items)
        {
            // An item fails if its return reason is a single space or its trimmed routing number
            // is not exactly nine characters, e.g. "12345678 " trims to 8 and is flagged.
            if ((detail.ReturnReasonChar == " ") || (detail.ReturnRoutingNum.Trim().Length != 9))
            {
                errorItems.Add(detail);
            }
        }

        if (errorItems.Count > 0)
        {
            btnShowList.Visible = true;
            // Only the failing items are shown, replacing the full list until btnShowList reloads
            // it.
            ucBrowseItems1.DisplayItems(errorItems);

            ShowMessage(string.Format("There are {0} items requiring attention before a return file can be generated.", errorItems.Count));
        }
        else
        {
            Generate();
        }

        btnShowList.Visible = true;
    }

    protected void btnShowList_Click(object sender, EventArgs e)
    {
        DisplayItems();
    }

    protected List<ItemDetail> GetMarkedList()
    {
        QueryOptions opts;

        X9Query Q = Globals.NewX9Query();
        List<ItemDetailCriteriaP> criteria = new List<ItemDetailCriteriaP>();
        criteria.Add(new ItemDetailCriteriaP(EItemDetailField.ReturnGenMark, 1.ToString(), EFieldOrder.None));
        opts = new QueryOptions {QueryRows = EQueryRows.ALL_ROWS};
        List<ItemDetail> returnList = new List<ItemDetail>();
        try
        {
            // Only items with ReturnGenMark 1 are tested, while the list also shows mark 4.
            returnList = Q.GetItemDetailP(opts, criteria, null, EItemType.CHECK, true);
        }
        catch (Exception e)
        {
            ShowMessage("Error getting marked list", e);
            return null;
        }

        return returnList;
    }

    protected void btnReturn_Click(object sender, EventArgs e)
    {
        pnlDisplayLog.Visible = false;
        pnlItemList.Visible = true;
        pnlItemDetail.Visible = false;
    }


    /// <summary>
    /// Logs each message under the "Screen Message-Return ICL" source, as an error when an
    /// exception is given and as information otherwise, then posts it to the master page. The
    /// exception text is added to the screen message only when exceptionOnScreen is true.
    /// </summary>
    void ShowMessage(String messageIn, Exception exIn = null, Boolean exceptionOnScreen = false)
    {
        DBLogger logger = new DBLogger("Screen Message-Return ICL");
        logger.UserID = Globals.CurrentUser.UserID;
        String message = messageIn;
        try
        {
            logger.AuditType = EAuditType.APPLICATION_MESSAGE;

            if (exceptionOnScreen)
            {
                message = messageIn + " " + exIn.Message;
            }

            if (exIn != null)
            {
                logger.LogErrorMessage(exIn, message);
            }
            else
            {

                logger.LogInformationMessage(EAuditType.APPLICATION_MESSAGE, message);
            }
            PostMessage(message);
        }
        catch (Exception e1)
        {
            // If logging or posting throws, the failure is logged and swallowed, so the caller
            // continues.
            logger.LogErrorMessage(e1, message);
        }
    }
}
