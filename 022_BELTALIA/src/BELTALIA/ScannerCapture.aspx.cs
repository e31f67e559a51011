/*
 * Runs a check-scanning page. Page_Load first lets in only business-unit users or super users of
 * the savings/checking category, or global super users. On the first request it fills the
 * scanner-type list and, when the query string has scan=1, wires the scan button to client script
 * and shows the scanner's address and type. Client script fills hidden fields with the response
 * status, message text, MICR line and base64 front and rear images. A postback from the scan
 * button, or a timer tick once the async status is "2", runs FinishedScanning. FinishedScanning
 * saves the images, parses the MICR line, reserves a return reference and opens the item editor.
 * Page state lives in ViewState, except CarAmount and SavedPaperItemInfo, which live in Session.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Drawing.Imaging;

namespace BELTALIA
{
	using System.Web.UI.HtmlControls;

	using MelsaRia.X9SQL;
	using MelsaRia.X9SQL.Export;
	using MelsaRia.X9SQL.Query;


    using MelsaRia.Internal.Extensions;
    using MelsaRia.Scanner.PaniniScanner;
	using X9ImageClearingRef;

	/// <summary>
	/// Page for adding paper items, including scanning
	/// </summary>
	public partial class ScannerCapture : AuthorizedPageBase
	{
		#region Member Variables

		/// <summary>
		/// Shown as the only dropdown item when ScannerTypeList is empty.
		/// </summary>
		private const string NoScannerTypes = "No scanner types found";

        #endregion Member Variables

        #region Properties

        protected System.Web.Profile.DefaultProfile Profile
        {
            get { return ((System.Web.Profile.DefaultProfile)(this.Context.Profile)); }
        }
        protected X9Web.global_asax ApplicationInstance
        {
            get { return ((X9Web.global_asax)(this.Context.ApplicationInstance)); }
        }

		/// <summary>
		/// Session-backed, so it is shared by every page in the user's session; reads 0 when
		/// nothing is stored.
		/// </summary>
		protected decimal CarAmount
		{
			get { return Session["CarAmount"] == null ? 0 : (decimal)Session["CarAmount"]; }
			set { Session["CarAmount"] = value; }
		}

		/// <summary>
		/// Set by FinishedScanning from the clearing service; BuildPaperItemInfoFromUserInput turns
		/// it back into a long with Convert.ToInt64.
		/// </summary>
		protected string ReturnReferenceNumber
		{
			get { return ViewState["ReturnReferenceNumber"] as string; }
			set { ViewState["ReturnReferenceNumber"] = value; }
		}

		/// <summary>
		/// Reads false until set; DisplayImageScanner sets it to true even before any image exists.
		/// </summary>
		protected bool IsFrontImageSet
		{
			get { return ViewState["IsFrontImageSet"] == null ? false : (bool)ViewState["IsFrontImageSet"]; }
			set { ViewState["IsFrontImageSet"] = value; }
		}
		protected bool IsRearImageSet
		{
			get { return ViewState["IsRearImageSet"] == null ? false : (bool)ViewState["IsRearImageSet"]; }
			set { ViewState["IsRearImageSet"] = value; }
		}

		/// <summary>
		/// Holds the app-relative path that SaveImageToFile returns, such as
		/// "~/TempDir/{guid}.jpeg"; BuildPaperItemInfoFromUserInput maps it back with
		/// Server.MapPath to read the bytes.
		/// </summary>
		protected string FrontImageUrl
		{
			get { return ViewState["FrontImageUrl"] as string; }
			set { ViewState["FrontImageUrl"] = value; }
		}

		protected string RearImageUrl
		{
			get { return ViewState["RearImageUrl"] as string; }
			set { ViewState["RearImageUrl"] = value; }
		}

		protected string PrefinedMicr
		{
			get { return ViewState["PrefinedMicr"] as string; }
			set { ViewState["PrefinedMicr"] = value; }
		}

		protected X9MasterPage X9MasterPage
		{
			get
			{
				return (X9MasterPage)this.Page.Master;
			}
		}
		protected bool IsItemDetailsReadOnly
		{
			get { return (ViewState["IsItemDetailsReadOnly"] == null) ? false : (bool)ViewState["IsItemDetailsReadOnly"]; }
			set { ViewState["IsItemDetailsReadOnly"] = value; }
		}

		/// <summary>
		/// The Session key is ClientID plus a suffix, so the value outlives postbacks;
		/// DisplayItemDetailsEditor resets it to null.
		/// </summary>
		protected X9ImageClearingRef.ClrPaperItemInfo SavedPaperItemInfo
		{
			get { return Session[ClientID + "_SavedPaperItemInfo"] as X9ImageClearingRef.ClrPaperItemInfo; }
			set { Session[ClientID + "_SavedPaperItemInfo"] = value; }
		}

        /// <summary>
        /// True only when the query string value is exactly "1"; a missing or different value
        /// counts as PDF mode.
        /// </summary>
        private bool IsScan { get { return Request.QueryString["scan"] == "1"; } }
        private bool IsPDF { get { return !IsScan; } }

        /// <summary>
        /// determines if asynchronous scanning is currently in-process
        /// </summary>
        protected bool IsScanning
        {
            // The timer handler sets this back to false before it processes a finished scan.
            get { return ViewState["IsScanning"] == null ? false : (bool)ViewState["IsScanning"]; }
            set { ViewState["IsScanning"] = value; }
        }

        private string ScannerAddress
        {
            // Falls back to the global default URL when the user's address is null, empty or
            // whitespace.
            get { return !string.IsNullOrWhiteSpace(GaltaVia.Globals.CurrentUser.ScannerAddress) ? GaltaVia.Globals.CurrentUser.ScannerAddress : GaltaVia.Globals.DefaultScannerUrl; }
        }

        private int ScannerTypeValue
        {
            // Negative stored values are clamped, so -1 becomes 0.
            get { return GaltaVia.Globals.CurrentUser.ScannerTypeValue >= 0 ? GaltaVia.Globals.CurrentUser.ScannerTypeValue : 0; }
        }

        private ScannerType ScannerType
        {
            // GetValueOrDefault yields the enum's zero value when the user has no scanner type
            // stored.
            get { return GaltaVia.Globals.CurrentUser.ScannerType.GetValueOrDefault(); }
        }

        protected List<SerializableListItem> ScannerTypeList
        {
            // When ViewState has no list, a new empty list comes back but is not stored, so
            // callers must assign before adding.
            get { return (ViewState["ScannerTypeList"] == null) ? new List<SerializableListItem>() : (List<SerializableListItem>)ViewState["ScannerTypeList"]; }
            set { ViewState["ScannerTypeList"] = value; }
        }
        #endregion Properties

        #region Event Handlers
        /// <summary>
        /// The title is set only on the first request. The direct cast means a master page of
        /// another type throws rather than giving null.
        /// </summary>
        protected override void OnLoad(EventArgs e)
		{ 
			base.OnLoad(e);

			if (!Page.IsPostBack)
			{
				var mp = (X9MasterPage)Master;
				if (mp != null)
					mp.PageTitle = "Scan Checks";
			}
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			try
			{
                // Any one of the three role checks is enough. Otherwise a message is left in
                // Session for the home page and the user is redirected.
                if(!GaltaVia.Globals.CurrentUserRole.IsBusinessUnitUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID) && !GaltaVia.Globals.CurrentUserRole.IsBusinessUnitSuperUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID) && !GaltaVia.Globals.IsSuperUser())
                {
                    Session["HomePageMessage"] = "You do not have permission to access the Scanner Capture page.";
                    Response.Redirect("~/Default.aspx");
                    return;
                }

                // Registered on every request, postbacks included, so the scanning script
                // functions stay on each rendered page.
                Page.ClientScript.RegisterClientScriptInclude("SubmitOnEnter.js", VirtualPathUtility.ToAbsolute("~/js/SubmitOnEnter.js"));
                Page.ClientScript.RegisterClientScriptInclude("ClickConfirmation.js", VirtualPathUtility.ToAbsolute("~/js/ClickConfirmation.js"));
                Page.ClientScript.RegisterClientScriptInclude("LowSpeedScanner.js", VirtualPathUtility.ToAbsolute("~/js/LowSpeedScanner.js"));

                if (!Page.IsPostBack)
				{
                    // Runs before any dropdown is filled; on postbacks the list comes back from
                    // ViewState.
                    LoadScannerTypes();

                    if(IsScan)
                    {
                        // The onclick handler is built from the user's effective scanner address,
                        // with the default URL used when none is set.
                        SetScannerFunctionAttributes(ScannerAddress);
                        DisplayImageScanner();
                    }
                }
			}
			catch (Exception ex)
			{
				ShowMessage("Error loading scanner capture page", ex, true);
			}
		}

        /// <summary>
        /// Binds ScannerTypeList when it has items and otherwise inserts a single placeholder item.
        /// A non-negative value is then selected, such as "0" for value 0.
        /// </summary>
        protected void PopulateScannerTypeDropDown(DropDownList ddlScannerType, int selectedScannerTypeValue)
        {
            if (ScannerTypeList != null && ScannerTypeList.Count > 0)
            {
                ddlScannerType.DataSource = ScannerTypeList;
                ddlScannerType.DataTextField = "text";
                ddlScannerType.DataValueField = "value";
                ddlScannerType.DataBind();
            }
            else
                ddlScannerType.Items.Insert(0, NoScannerTypes);

            if (selectedScannerTypeValue >= 0)
                ddlScannerType.SelectedValue = selectedScannerTypeValue.ToString();
        }

        private void SetScannerFunctionAttributes(string scannerAddress)
        {
            // {0} receives the JavaScript-string-encoded address, so quotes in the address stay
            // inside the literal. "return false" cancels the button's own postback for that click.
            const string js = @"startContinuousScan('{0}');return false;";

            string scanparams = string.Empty;
            // Only the MIdeal type gets a handler; any other type shows a message and leaves the
            // button's attributes unchanged.
            if (ScannerType == ScannerType.MIdeal)
                scanparams = string.Format(js, HttpUtility.JavaScriptStringEncode(scannerAddress));
            else
            {
                ShowMessage("Only the Panini MIdeal is currently supported.");
                return;
            }

            btnScanImage.Attributes.Add("onclick", scanparams);
        }

        private void DisplayImageScanner()
        {
            try
            {
                btnScanImage.Visible = true;
                btnChangeScanner.Visible = true;

                pnlWorkflowButtons.Visible = true;

                IsFrontImageSet = true;

                // The label is HTML-encoded for display, while the hidden fields give the client
                // script the plain address and the numeric type.
                lblScannerURL.Text = HttpUtility.HtmlEncode(ScannerAddress);
                hdnScannerURL.Value = ScannerAddress;
                hdnScannerType.Value = ScannerTypeValue.ToString();
                lblScannerType.Text = ScannerType.ToString();

            }
            catch (Exception ex)
            {
                ShowMessage("Error displaying image selector.", ex);
            }
        }

		private void DisplayImageSelector()
		{
			var l = new DBLogger();
			try
			{
				pnlWorkflowButtons.Visible = true;

				// Builds a GUID-named .png path in the physical temp folder and the matching
				// absolute virtual path.
				string tempImagePath = Path.Combine(GaltaVia.Globals.GetTempDirPhysical(Server), Guid.NewGuid() + ".png");
				string virtualImagePath = VirtualPathUtility.ToAbsolute(Path.Combine(GaltaVia.Globals.TempDirLogical, Path.GetFileName(tempImagePath)));
			}
			catch (Exception ex)
			{
				ShowMessage("Error displaying image selector.", ex);
			}
		}

		/// <summary>
		/// Resets the saved item and records the read-only flag. New items default to generating a
		/// letter and doing a GL adjustment, and a blank source ledger is filled from the service
		/// before the MICR fields and amount are copied into an ItemDetail.
		/// </summary>
		private void DisplayItemDetailsEditor(X9ImageClearingRef.ClrPaperItemInfo paperItemInfo = null, bool isReadOnly = false)
		{
			try
			{
				SavedPaperItemInfo = null;
				IsItemDetailsReadOnly = isReadOnly;

				// if not supplied, add some defaults for new
				if (paperItemInfo == null)
				{
					paperItemInfo = new X9ImageClearingRef.ClrPaperItemInfo
					{
						GenerateLetter = true,
						DoGLAdjustment = true
					};
				}

                // Failing to fetch the default ledger is reported, but the editor setup still goes
                // on.
                try
                {
                    if (String.IsNullOrWhiteSpace(paperItemInfo.SourceGeneralLedger))
                    {
                        IX9ImageClearing service = GaltaVia.Globals.GetService();
                        paperItemInfo.SourceGeneralLedger = service.GetSourceGeneralLedger();
                    }
                }
                catch (Exception ex)
                {
                    ShowMessage("Error loading default Source General Ledger.", ex);
                }

                var itemDetail = new ItemDetail()
                {
                    AuxOnUs = paperItemInfo.AuxOnUs,
                    EPC = paperItemInfo.EPC,
                    RoutingNum = paperItemInfo.RoutingNum,
                    OnUs = paperItemInfo.OnUs,
                    ItemAmount = paperItemInfo.ItemAmount,
                };
                
                pnlWorkflowButtons.Visible = true;

			}
			catch (Exception ex)
			{
				ShowMessage("Error displaying item details editor.", ex);
			}
		}

		/// <summary>
		/// Reads the images from the files that FinishedScanning saved, so both image URLs must
		/// already be set; the other fields are fixed literal values.
		/// </summary>
		private X9ImageClearingRef.ClrPaperItemInfo BuildPaperItemInfoFromUserInput()
		{
			return new X9ImageClearingRef.ClrPaperItemInfo
				{
                    FrontImage = File.ReadAllBytes(Server.MapPath(FrontImageUrl)),
                    RearImage = File.ReadAllBytes(Server.MapPath(RearImageUrl)),
                    AuxOnUs = "50001",
                    EPC = "1",
                    RoutingNum = "123456780",
                    OnUs = "1234567/1234",
                    ItemAmount = 1000,
                    ReturnRef = Convert.ToInt64(ReturnReferenceNumber),
                    ReturnReason = 'X',
                    BusinessDate = DateTime.Now.AtMidnight(),
                    EndoringSeqNum = "101",
                    BOFDSeqNum = "90001",
                    DepositAccountNum = "99990001",
                    DoGLAdjustment = false,
                    SourceGeneralLedger = "GL090324",
                    GenerateLetter = false,
                    InformationNote = ""
				};
		}

		#endregion Event Handlers

		#region Private Methods


		/// <summary>
		/// Always logs under "Scanner Capture", as an error when ex is given and as information
		/// otherwise. The exception text is appended on screen only when showExceptionMsg is true
		/// and ex is not null; without an X9MasterPage the message is only logged.
		/// </summary>
		private void ShowMessage(string message, Exception ex = null, bool showExceptionMsg = false)
		{
			var l = new DBLogger("Scanner Capture");
			if (ex != null)
				l.LogErrorMessage(ex, message);
			else
				l.LogInformationMessage(message);
			
            var mp = this.Master as X9MasterPage;
            if (mp != null)
            {
                if (showExceptionMsg && ex != null)
                    mp.PostMessage(message + " " + ex.Message);
                else
                    mp.PostMessage(message);
            }
        }

		/// <summary>
		/// Invalid base64 throws FormatException, which FinishedScanning's catch handles. The file
		/// always gets a new GUID name and a .jpeg extension, and the app-relative path is returned
		/// rather than the physical one.
		/// </summary>
		private string SaveImageToFile(string base64)
		{

			string fileName = Guid.NewGuid().ToString();
			string tempImagePath = "~/TempDir/" + fileName + ".jpeg";
            string imagePath = Server.MapPath(tempImagePath);

            byte[] image = Convert.FromBase64String(base64);
            File.WriteAllBytes(imagePath, image);
			
			return tempImagePath;
		}

		/// <summary>
		/// Splits the MICR line on ':' and 'A'. For example, "1001A123456780A987654&lt;12C" gives
		/// AuxOnUs "1001", RoutingNum "123456780" and OnUs "987654/12/", because '&lt;' and 'C' in
		/// the third field become '/'.
		/// </summary>
		private X9ImageClearingRef.ClrPaperItemInfo ParseMicr(string micr)
		{
			var paperItemInfo = new X9ImageClearingRef.ClrPaperItemInfo();

			// When reason validation is off, the business date, deposit account and a blank return
			// reason are set up front; otherwise they are left unset.
			if (!GaltaVia.Globals.PaperCaptureValidateReason)
			{
				paperItemInfo.BusinessDate = DateTimeEx.TodayAtMidnight();
				paperItemInfo.DepositAccountNum = "0000000000000";
				paperItemInfo.ReturnReason = ' ';
			}

			if (micr != null)
			{
				string[] fields = micr.Split(':', 'A');
				// A null MICR line, or one with fewer than three fields, leaves the MICR fields
				// unset.
				if (fields.Length > 2)
				{
					paperItemInfo.AuxOnUs = fields[0].Replace("<", string.Empty).Replace("A", String.Empty).Replace("C", string.Empty);
					paperItemInfo.RoutingNum = fields[1];
					paperItemInfo.OnUs = fields[2].Replace("<", "/").Replace("C", "/");
				}
			}

			return paperItemInfo;
		}

        /// <summary>
        /// Only a status of exactly "200" goes on; any other status logs and shows the response
        /// text. The images are saved before parsing, and a return reference is reserved before the
        /// editor opens.
        /// </summary>
        private void FinishedScanning()
        {
            var l = new DBLogger();
            try
            {
                if (hdnResponseStatus.Value != "200")
                {
                    ShowMessage("Error scanning check. " + hdnResponseText.Value);
                    l.LogErrorMessage($"Error scanning check. {hdnResponseText.Value} (Status:{hdnResponseStatus.Value})");
                    return;
                }

                var micr = hdnMicr.Value;

                FrontImageUrl = SaveImageToFile(hdnFront.Value);
                RearImageUrl = SaveImageToFile(hdnRear.Value);

                var paperItemInfo = ParseMicr(micr);

                IX9ImageClearing service = GaltaVia.Globals.GetService();
                var next = service.GetReturnRefForPaperItem();

                // Kept in ViewState as a string so later postbacks can build the item with the
                // same reference.
                ReturnReferenceNumber = next.ToString();

                l.TechyInfo = $"MICR:{micr} RoutingNum:{paperItemInfo.RoutingNum} AuxOnUs:{paperItemInfo.AuxOnUs}, OnUs:{paperItemInfo.OnUs}, RRN:{ReturnReferenceNumber}";
                l.LogInformationMessage($"Scanned item {ReturnReferenceNumber} with MICR {micr}");

                DisplayItemDetailsEditor(paperItemInfo);
                // Clearing the status means a later postback with no new scan takes the error
                // branch instead of reprocessing this one.
                hdnResponseText.Value = "";
                hdnResponseStatus.Value = "";
                hdnMicr.Value = "";
                hdnRear.Value = "";
            }
            catch (Exception ex)
            {
                // The full exception is logged, while the user sees only a generic message.
                l.LogErrorMessage(ex, "Error processing scan information");
                ShowMessage("Error scanning image");
            }
        }
		#endregion Private Methods

        protected void btnScanImage_Click(object sender, EventArgs e)
        {
            // Processes whatever the client script left in the hidden fields.
            FinishedScanning();
        }

        protected void btnChangeScanner_Click(object sender, EventArgs e)
        {
            try
            {
                // Prefills the editor with the effective address, which may be the global default.
                txtScannerAddress.Text = ScannerAddress;
                PopulateScannerTypeDropDown(ddlScannerType, ScannerTypeValue);
                pnlScanner.Visible = true; 
            }
            catch (Exception ex)
            {
                ShowMessage("Error showing fields for changing the scanner", ex);
            }
        }

        protected void btnSaveScanner_Click(object sender, EventArgs e)
        {
            try
            {
                var scannerAddress = txtScannerAddress.Text;

                var currentUser = GaltaVia.Globals.CurrentUser;

                var userMgr = new X9User(X9Settings.ConnectionString);
                var Userid = userMgr.GetCurrentUserID();
                var scannerTypeSelection = ddlScannerType.SelectedValue;

                var user = new UserInfo();
                user.UserID = currentUser.UserID;
                user.ScannerAddress = scannerAddress;
                // The dropdown value is the enum's numeric string, as LoadScannerTypes stored it,
                // cast to a nullable ScannerType.
                user.ScannerType = (ScannerType?) scannerTypeSelection.ToInteger();

                // The labels and the button are updated only when Update returns true.
                if (userMgr.Update(user))
                {
                    pnlScanner.Visible = false;
                    lblScannerURL.Text = HttpUtility.HtmlEncode(scannerAddress);
                    lblScannerType.Text = user.ScannerType.ToString();

                    // SetScannerFunctionAttributes reads the type from Globals.CurrentUser, not
                    // from the UserInfo just saved.
                    SetScannerFunctionAttributes(scannerAddress);
                    DisplayImageScanner();

                    ShowMessage($"Updated scanner to {scannerAddress}, {user.ScannerType.ToString()}");
                }
                else
                    ShowMessage("Error. Scanner not updated");
            }
            catch (Exception ex)
            {
                ShowMessage("Error. Unable to saving scanner information", ex);
            }
        }

        protected void btnCancelScanner_Click(object sender, EventArgs e)
        {
            pnlScanner.Visible = false;
        }

        protected void timerScanProgress_Tick(object sender, EventArgs e)
        {
            // Acts only in async mode after client script sets status "2". Resetting it to "0"
            // first keeps a later tick from handling the same scan twice.
            if (X9Settings.ScanAsync && hdnScanStatus.Value == "2")
            {
                IsScanning = false;
                hdnScanStatus.Value = "0";
                FinishedScanning();
            }
        }

        private void LoadScannerTypes()
        {
            // Builds the list only when ViewState has none, with one item per enum value: its name
            // as text and its number as value.
            if (ScannerTypeList == null || ScannerTypeList.Count <= 0)
            {
                // Assigns first, so the Adds below go to the list now held in ViewState.
                ScannerTypeList = new List<SerializableListItem>();

                foreach (int i in Enum.GetValues(typeof(ScannerType)))
                {
                    var li = new SerializableListItem();
                    li.Text = Enum.GetName(typeof(ScannerType), i);
                    li.Value = i.ToString();
                    ScannerTypeList.Add(li);
                }
            }
        }
    }
}
