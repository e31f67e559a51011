/*
 * Drives a three-step capture of a paper check from a scanned PDF: pick a PDF from a shared
 * folder, cut front and rear check images out of its pages, then enter item details and submit
 * them to the image clearing service. DisplayPdfSelector, DisplayImageSelector and
 * DisplayItemDetailsEditor each switch to one step's panel, and most handlers finish by calling
 * one of them to redraw that step. The loaded PdfDocument and the saved draft item are kept in
 * Session under keys built from ClientID. The page index, return reference, image URLs and flags
 * round-trip in ViewState. Submit reads the form through BuildPaperItemInfoFromUserInput, archives
 * the source PDF on success, and then either opens the business queue or shows the saved item
 * read-only.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;
using X9ImageClearingRef;

public partial class DALSANOCapture : AuthorizedPageBase {
	/// <summary>
	/// Kept in Session rather than ViewState, so the document object stays on the server between
	/// postbacks; the key joins ClientID with a suffix. It is set by ucFolderBrowser_OnFileSelected
	/// and read by page navigation, image extraction and Submit.
	/// </summary>
	protected PdfDocument PdfDocument {
		get { return Session[ClientID + "_PdfDocument"] as PdfDocument; }
		set { Session[ClientID + "_PdfDocument"] = value; }
	}

	/// <summary>
	/// Zero-based index of the PDF page shown in the region selector. It reads 0 before anything is
	/// stored, and the next and previous handlers keep it between 0 and PageCount - 1.
	/// </summary>
	protected int CurrentPdfPageIndex {
		get {
			if (ViewState["CurrentPdfPageIndex"] == null) {
				return 0;
			}

			return (int)ViewState["CurrentPdfPageIndex"];
		}
		set { ViewState["CurrentPdfPageIndex"] = value; }
	}

	/// <summary>
	/// Holds the text of the service's GetReturnRefForPaperItem result, or a placeholder message
	/// when that call fails. Submit later parses it as a long, so the placeholder makes the item
	/// unreadable and blocks submission.
	/// </summary>
	protected string ReturnReferenceNumber {
		get { return ViewState["ReturnReferenceNumber"] as string; }
		set { ViewState["ReturnReferenceNumber"] = value; }
	}

	/// <summary>
	/// Set by btnSetFrontImage_OnClick. Together with IsRearImageSet it enables the Next button in
	/// DisplayImageSelector, and both flags are reset to false when a new PDF is chosen.
	/// </summary>
	protected bool IsFrontImageSet {
		get {
			if (ViewState["IsFrontImageSet"] == null) {
				return false;
			}

			return (bool)ViewState["IsFrontImageSet"];
		}
		set { ViewState["IsFrontImageSet"] = value; }
	}

	protected bool IsRearImageSet {
		get {
			if (ViewState["IsRearImageSet"] == null) {
				return false;
			}

			return (bool)ViewState["IsRearImageSet"];
		}
		set { ViewState["IsRearImageSet"] = value; }
	}

	/// <summary>
	/// App-relative URL of the current front image. It starts as the placeholder copy and is
	/// replaced by the extracted selection; BuildPaperItemInfoFromUserInput maps it back to a
	/// physical path to read the bytes.
	/// </summary>
	protected string FrontImageUrl {
		get { return ViewState["FrontImageUrl"] as string; }
		set { ViewState["FrontImageUrl"] = value; }
	}

	protected string RearImageUrl {
		get { return ViewState["RearImageUrl"] as string; }
		set { ViewState["RearImageUrl"] = value; }
	}

	protected X9MasterPage X9MasterPage {
		get { return (X9MasterPage)Page.Master; }
	}

	/// <summary>
	/// True when the details step shows an already saved item. In that mode Back, Submit and the
	/// action list are hidden and Done is shown instead.
	/// </summary>
	protected bool IsItemDetailsReadOnly {
		get {
			if (ViewState["IsItemDetailsReadOnly"] == null) {
				return false;
			}

			return (bool)ViewState["IsItemDetailsReadOnly"];
		}
		set { ViewState["IsItemDetailsReadOnly"] = value; }
	}

	/// <summary>
	/// Draft of the entered details, kept when the user goes Back from the details step so that
	/// Next can refill the form. It is cleared each time the details editor or the PDF selector is
	/// shown.
	/// </summary>
	protected ClrPaperItemInfo SavedPaperItemInfo {
		get { return Session[ClientID + "_SavedPaperItemInfo"] as ClrPaperItemInfo; }
		set { Session[ClientID + "_SavedPaperItemInfo"] = value; }
	}


	/// <summary>
	/// This order is the order of the action list, after a leading blank entry. Submit maps the
	/// chosen value back by name with Enum.Parse.
	/// </summary>
	protected enum SubmitAction {
		Match,
		LookupAccountAndTransferToResearch,
		Cancel
	}


	/// <summary>
	/// Users who are not a business unit user or business unit super user for the savings and
	/// checking category, and not a global super user, are sent to the home page with a message
	/// left in Session.
	/// </summary>
	protected void Page_Load(object sender, EventArgs e) {
		// Security
		if (!Globals.CurrentUserRole.IsBusinessUnitUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID) &&
			!Globals.CurrentUserRole.IsBusinessUnitSuperUser(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID) && !Globals.IsSuperUser()) {
			Session["HomePageMessage"] = @"You do not have permission to access the DALSANO Capture page.";
			Response.Redirect("~/Default.aspx");
			return;
		}

		Page.ClientScript.RegisterClientScriptInclude("DALSANOCapture.js", VirtualPathUtility.ToAbsolute("~/js/DALSANOCapture.js"));
		Page.ClientScript.RegisterClientScriptInclude("SubmitOnEnter.js", VirtualPathUtility.ToAbsolute("~/js/SubmitOnEnter.js"));

		// Only the first request shows the folder browser; the later steps are driven by postback
		// handlers.
		if (!Page.IsPostBack) {
			DisplayPdfSelector();
		}
	}

	protected void ChildControl_OnError(object sender, ControlErrorEventArgs e) {
		ShowError(e.Message);
	}


	/// <summary>
	/// Loads the chosen PDF by making a working copy in the temp folder and fetching a return
	/// reference. A placeholder image stands in for both sides until the user cuts real ones.
	/// </summary>
	protected void ucFolderBrowser_OnFileSelected(object sender, EventArgs e) {
		DBLogger logger = new DBLogger("DALSANO Capture");

		try {
			String sourceFolder = ucFolderBrowser.SelectedFilePath;
			String workFolder = Globals.GetTempDirPhysical(Server);

			String rootPdfFile = Path.GetFileName(ucFolderBrowser.SelectedFilePath);
			String workPdfFile = Path.Combine(workFolder, rootPdfFile);
			// Sidecar file next to the working copy that holds the user name of whoever opened
			// this PDF first. Submit deletes it together with the working copy.
			String userFile = String.Format("{0}.user", workPdfFile);

			String imageMmFile = Server.MapPath("~/Images\\DalsanoCaptureCheckPlaceholder.png");

			String imageFilename = Guid.NewGuid() + ".png";
			String imageWorkFile = Path.Combine(workFolder, imageFilename);
			String imageWorkFilewww = VirtualPathUtility.ToAbsolute(Path.Combine(Globals.TempDirLogical, imageFilename));

			logger.TechyInfo = String.Format("workFolder:{0} rootPdfFile:{1} workPdfFile:{2} userFile:{3} imageFile:{4} imageWorkFile:{5} imageWorkFilewww:{6}",
				workFolder, rootPdfFile, workPdfFile, userFile, imageMmFile, imageWorkFile, imageWorkFilewww);
			logger.ForceTechyInfo = true;

			String errorMessage;
			if (!axFile.IsAccessible(ucFolderBrowser.SelectedFilePath, out errorMessage)) {
				logger.LogErrorMessage(string.Format("{0} is not accessible. {1}", ucFolderBrowser.SelectedFilePath, errorMessage));
				ShowError(string.Format("{0} is not accessible. Please make sure that file is not already opened, and try again later.", ucFolderBrowser.SelectedFilePath));
				return;
			}

			// An existing working copy means this PDF was already opened. The stored owner is
			// read, and if it differs from the current user a warning is posted, but loading still
			// goes on. If the sidecar can't be read, the name stays "Another user", so the warning
			// still appears.
			if (File.Exists(workPdfFile)) {
				string currentUser = "Another user";
				try {
					currentUser = File.ReadAllText(userFile);
				} catch (Exception userEx) {
					logger.LogErrorMessage(userEx, "Unable to get user id for existing capture session.  Processing will continue.");
				}
				if (currentUser != Globals.CurrentUser.UserName) {
					ShowError(string.Format("{0} is already processing {1}. This is only a WARNING.", currentUser, rootPdfFile));
				}
			} else {
				try {
					File.WriteAllText(userFile, Globals.CurrentUser.UserName);
				} catch (Exception userEx) {
					logger.LogErrorMessage(userEx, "Error saving user file.  Processing will continue.");
				}
			}

			axFile.CopyFileAndRename(sourceFolder, workPdfFile, 200);

			PdfDocument = new PdfDocument(workPdfFile, ucFolderBrowser.SelectedFilePath);
			CurrentPdfPageIndex = 0;
			IsFrontImageSet = false;
			IsRearImageSet = false;

			IX9ImageClearing service = Globals.GetService();

			try {
				ReturnReferenceNumber = service.GetReturnRefForPaperItem().ToString();
			} catch (Exception) {
				ReturnReferenceNumber = "Unknown (service not running)...";
			}

			// The placeholder is copied under a fresh GUID name, so both URLs point to this one
			// copy until the front and rear are set.
			axFile.CopyFileAndRename(imageMmFile, imageWorkFile, 100);

			FrontImageUrl = imageWorkFilewww;
			RearImageUrl = imageWorkFilewww;

			DisplayImageSelector();

			ucSelectImagesItemImageView.DisplayImages(FrontImageUrl, RearImageUrl, true);
		} catch (Exception ex) {
			ShowError("Error loading selected PDF.", ex);
			logger.LogErrorMessage(ex, "Error loading selected PDF");
		}
	}

	protected void btnBack_OnClick(object sender, EventArgs e) {
		// From the image step, Back restarts the page at the PDF selector. Response.Redirect ends
		// the request with a ThreadAbortException, which is caught so it isn't reported as an
		// error; the runtime raises it again after the catch, so the request still ends.
		if (pnlSelectImages.Visible) {
			try {
				Response.Redirect("~/AMP/DALSANOCapture.aspx");
			} catch (System.Threading.ThreadAbortException) {
			}
		} else if (pnlItemDetails.Visible) {
			// From the details step, the typed values are kept in SavedPaperItemInfo before
			// returning to the image step. A read failure here is only logged by the builder.
			SavedPaperItemInfo = BuildPaperItemInfoFromUserInput();
			DisplayImageSelector();
		}
	}

	protected void btnDone_OnClick(object sender, EventArgs e) {
		try {
			Response.Redirect("~/AMP/DALSANOCapture.aspx");
		} catch (System.Threading.ThreadAbortException) {
		}
	}

	protected void btnPreviousPage_OnClick(object sender, EventArgs e) {
		try {
			if (PdfDocument == null || PdfDocument.PageCount <= 0) {
				return;
			}

			// Clamped at zero, so Previous on the first page just redraws it.
			CurrentPdfPageIndex -= 1;
			if (CurrentPdfPageIndex < 0) {
				CurrentPdfPageIndex = 0;
			}

			DisplayImageSelector();
		} catch (Exception ex) {
			ShowError("Error navigating to previous PDF page.", ex);
		}
	}

	protected void btnNextPage_OnClick(object sender, EventArgs e) {
		try {
			if (PdfDocument == null || PdfDocument.PageCount <= 0) {
				return;
			}

			CurrentPdfPageIndex += 1;
			// Clamped at the last page. For example, with 3 pages and index 2, Next gives 3, which
			// is set back to 2.
			if (CurrentPdfPageIndex >= PdfDocument.PageCount) {
				CurrentPdfPageIndex = PdfDocument.PageCount - 1;
			}

			DisplayImageSelector();
		} catch (Exception ex) {
			ShowError("Error navigating to next PDF page.", ex);
		}
	}

	protected void btnSetFrontImage_OnClick(object sender, EventArgs e) {
		try {
			// ExtractSelectionImage returns the URL of an image cut from the region marked on the
			// current page. DisplayImageSelector then redraws the page and recomputes whether Next
			// is enabled.
			FrontImageUrl = ucImageRegionSelector.ExtractSelectionImage();
			IsFrontImageSet = true;
			DisplayImageSelector();

			ucSelectImagesItemImageView.DisplayImages(FrontImageUrl, RearImageUrl, true);
			X9MasterPage.ResetScrollPosition();
		} catch (Exception ex) {
			ShowError("Error extracting the front check image.", ex, true);
		}
	}

	protected void btnSetRearImage_OnClick(object sender, EventArgs e) {
		try {
			RearImageUrl = ucImageRegionSelector.ExtractSelectionImage();
			IsRearImageSet = true;
			DisplayImageSelector();

			ucSelectImagesItemImageView.DisplayImages(FrontImageUrl, RearImageUrl, false);
			X9MasterPage.ResetScrollPosition();
		} catch (Exception ex) {
			ShowError("Error extracting the rear check image.", ex, true);
		}
	}

	protected void btnSaveImageRotation_OnClick(object sender, EventArgs e) {
		try {
			// The image view stores its rotation of the displayed image, and then both views are
			// redrawn from the same URLs.
			ucSelectImagesItemImageView.SaveDisplayedImageRotation();
			DisplayImageSelector();

			ucSelectImagesItemImageView.DisplayImages(FrontImageUrl, RearImageUrl, true);
		} catch (Exception ex) {
			ShowError("Error saving image rotation.", ex);
		}
	}

	protected void btnSelectImagesNext_OnClick(object sender, EventArgs e) {
		try {
			// Refills the form from the draft saved by Back, or starts a blank item when there is
			// no draft.
			DisplayItemDetailsEditor(SavedPaperItemInfo);
		} catch (Exception ex) {
			ShowError("Error saving check images.", ex);
		}
	}


	/// <summary>
	/// Fills the return reason list each time the form view creates its item. It preselects the
	/// bound item's reason when that reason matches a configured code.
	/// </summary>
	protected void frmItemDetails_OnItemCreated(object sender, EventArgs e) {
		DropDownList ddlReturnReason = frmItemDetails.FindControl("ddlReturnReason") as DropDownList;
		if (ddlReturnReason != null) {
			var returnCodes =
				X9Settings.ReturnCodes.Select(rc => new {Code = rc.Code, DisplayText = rc.Code + (rc.Code != ' ' ? " - " : "") + rc.ShortDescription});
			ddlReturnReason.DataTextField = "DisplayText";
			ddlReturnReason.DataValueField = "Code";
			ddlReturnReason.DataSource = returnCodes;
			ddlReturnReason.DataBind();

			// The data source is the one-element array set by DisplayItemDetailsEditor, so First
			// is the item being edited.
			var paperItemInfos = frmItemDetails.DataSource as IEnumerable<ClrPaperItemInfo>;
			if (paperItemInfos != null && paperItemInfos.Any()) {
				var paperItemInfo = paperItemInfos.First();

				if (paperItemInfo.ReturnReason != null && returnCodes.Any(rc => rc.Code == paperItemInfo.ReturnReason)) {
					ddlReturnReason.SelectedValue = paperItemInfo.ReturnReason.ToString();
				}
			}
		}
	}

	protected void DateField_OnServerValidate(object source, ServerValidateEventArgs args) {
		Validation.DateField_OnServerValidate(source, args);
	}

	protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args) {
		Validation.SqlSafeField_OnServerValidate(source, args);
	}

	protected void MicrField_OnServerValidate(object source, ServerValidateEventArgs args) {
		Validation.MicrField_OnServerValidate(source, args);
	}

	protected void OnUs_OnServerValidate(object source, ServerValidateEventArgs args) {
		Validation.OnUs_OnServerValidate(source, args);
	}


	protected void btnSubmit_OnClick(object sender, EventArgs e) {
		Submit();
	}


	/// <summary>
	/// First step. It also drops any saved draft, so a newly chosen PDF starts with empty details.
	/// </summary>
	private void DisplayPdfSelector() {
		try
		{
			SavedPaperItemInfo = null;

			pnlSelectPdf.Visible = true;
			pnlSelectImages.Visible = false;
			pnlItemDetails.Visible = false;
			pnlWorkflowButtons.Visible = false;
			
			var folderPath = Globals.PaperCaptureSharedFolder;
			var fileFilterDesc = "*.pdf";
			ucFolderBrowser.DisplayFolderBrowser(folderPath, fileFilterDesc);
		} catch (Exception ex) {
			ShowError("Error displaying folder browser.", ex);
		}
	}

	/// <summary>
	/// Second step. Each call renders the current page to a new GUID-named PNG in the temp folder
	/// and hands its URL to the region selector.
	/// </summary>
	private void DisplayImageSelector() {
		try {
			pnlSelectPdf.Visible = false;
			pnlItemDetails.Visible = false;
			
			pnlSelectImages.Visible = true;
			pnlWorkflowButtons.Visible = true;
			btnSelectImagesNext.Visible = true;
			ddlActions.Visible = false;
			btnDone.Visible = false;
			btnBack.Visible = true;
			btnSubmit.Visible = false;

			var extractedPageImageFormat = System.Drawing.Imaging.ImageFormat.Png;

			// Binding happens before the document check, so the panel still binds when no PDF is
			// loaded.
			pnlSelectImages.DataBind();

			if (PdfDocument == null || PdfDocument.PageCount <= 0) {
				return;
			}

			ltlSelectImagesRRN.Text = ReturnReferenceNumber;

			lblPdfFilename.Text = PdfDocument.Filename;

			var selectorExtractFile = Path.Combine(Globals.GetTempDirPhysical(Server), String.Format("{0}.{1}", Guid.NewGuid(), extractedPageImageFormat));
			var selectorImageURL = VirtualPathUtility.ToAbsolute(Path.Combine(Globals.TempDirLogical, Path.GetFileName(selectorExtractFile)));

			PdfDocument.ExtractPageImage(CurrentPdfPageIndex, selectorExtractFile, extractedPageImageFormat);

			ucImageRegionSelector.DisplayImage(selectorImageURL);
			// Next becomes available only after both sides have been cut from the PDF.
			btnSelectImagesNext.Enabled = IsFrontImageSet && IsRearImageSet;
		} catch (Exception ex) {
			ShowError("Error displaying image selector.", ex);
		}
	}

	/// <summary>
	/// Third step. It shows the given item, or a new one with letter generation and GL adjustment
	/// checked, and clears the draft once it has been taken. With isReadOnly true it shows a saved
	/// item with only Done available.
	/// </summary>
	private void DisplayItemDetailsEditor(ClrPaperItemInfo paperItemInfo = null, bool isReadOnly = false) {
		try
		{
			SavedPaperItemInfo = null;
			IsItemDetailsReadOnly = isReadOnly;
			if (paperItemInfo == null) {
				paperItemInfo = new ClrPaperItemInfo {GenerateLetter = true, DoGLAdjustment = true};
			}
			
			try {
				// A blank source ledger is filled from the service. If that call fails, the error
				// is posted and the form still shows with the field empty.
				if (String.IsNullOrWhiteSpace(paperItemInfo.SourceGeneralLedger)) {
					IX9ImageClearing service = Globals.GetService();

					paperItemInfo.SourceGeneralLedger = service.GetSourceGeneralLedger();
				}
			} catch (Exception ex) {
				ShowError("Error loading default Source General Ledger.", ex);
			}

			// The MICR fields go to the MICR line control, separate from the form view, and
			// BuildPaperItemInfoFromUserInput reads them back from that control.
			var itemDetail = new ItemDetail {
				AuxOnUs = paperItemInfo.AuxOnUs,
				EPC = paperItemInfo.EPC,
				RoutingNum = paperItemInfo.RoutingNum,
				OnUs = paperItemInfo.OnUs,
				ItemAmount = paperItemInfo.ItemAmount
			};

			pnlSelectPdf.Visible = false;
			pnlSelectImages.Visible = false;
			
			pnlItemDetails.Visible = true;
			pnlWorkflowButtons.Visible = true;
			btnSelectImagesNext.Visible = false;
			btnBack.Visible = IsItemDetailsReadOnly != true;
			btnSubmit.Visible = IsItemDetailsReadOnly != true;
			btnDone.Visible = IsItemDetailsReadOnly == true;
			ddlActions.Visible = IsItemDetailsReadOnly != true;

			ltlItemDetailsRRN.Text = ReturnReferenceNumber;

			// The list keeps its items across postbacks, so they are added only on the first visit
			// to this step.
			if (ddlActions.Items.Count == 0) {
				ddlActions.Items.Add(new ListItem {Text = String.Empty, Value = String.Empty});
				foreach (var value in Enum.GetValues(typeof(SubmitAction))) {
					ddlActions.Items.Add(new ListItem {Text = ((SubmitAction)value).ToDisplayString(), Value = ((SubmitAction)value).ToString()});
				}
			}

			ucItemDetailsItemImageView.DisplayImages(FrontImageUrl, RearImageUrl, true);

			ucItemMicrLine.DisplayMicrLine(itemDetail, isReadOnly, false, !IsItemDetailsReadOnly, true);

			frmItemDetails.DataSource = new[] {paperItemInfo};

			pnlItemDetails.DataBind();
		} catch (Exception ex) {
			ShowError("Error displaying item details editor.", ex);
		}
	}

	/// <summary>
	/// Set by BuildPaperItemInfoFromUserInput when any field could not be read. Submit checks it
	/// right after the call, while the Back handler does not look at it.
	/// </summary>
	private bool paperItemInfoIncomplete;

	/// <summary>
	/// Copies the images and every input into a new item. The first exception stops the copying,
	/// leaves the remaining fields at their defaults and sets paperItemInfoIncomplete, but the
	/// partial item is still returned.
	/// </summary>
	private ClrPaperItemInfo BuildPaperItemInfoFromUserInput() {
		var paperItemInfo = new ClrPaperItemInfo();
		paperItemInfoIncomplete = false;

		try {
			paperItemInfo.FrontImage = File.ReadAllBytes(Server.MapPath(FrontImageUrl));
			paperItemInfo.RearImage = File.ReadAllBytes(Server.MapPath(RearImageUrl));
			paperItemInfo.AuxOnUs = ucItemMicrLine.AuxOnUs;
			paperItemInfo.EPC = ucItemMicrLine.EPC;
			paperItemInfo.RoutingNum = ucItemMicrLine.RoutingNum;
			paperItemInfo.OnUs = ucItemMicrLine.OnUs;
			paperItemInfo.ItemAmount = ucItemMicrLine.Amount;
			// A placeholder text such as the "service not running" message fails to convert here,
			// which marks the item incomplete; a null reference converts to 0.
			paperItemInfo.ReturnRef = Convert.ToInt64(ReturnReferenceNumber);
			// Takes the first character of the selected value. An empty selection throws here and
			// marks the item incomplete.
			paperItemInfo.ReturnReason = frmItemDetails.GetDropDownListSelectedValue("ddlReturnReason")[0];
			paperItemInfo.BusinessDate = frmItemDetails.GetTextBoxDateTime("txtBusinessDate");
			paperItemInfo.EndoringSeqNum = frmItemDetails.GetTextBoxText("txtEndorsingSequenceNum");
			paperItemInfo.BOFDSeqNum = frmItemDetails.GetTextBoxText("txtBOFDSequenceNum");
			paperItemInfo.DepositAccountNum = frmItemDetails.GetTextBoxText("txtDepositAccountNumber");
			paperItemInfo.DoGLAdjustment = frmItemDetails.GetCheckBoxChecked("cbxGeneralLedgerAdjustment");
			paperItemInfo.SourceGeneralLedger = frmItemDetails.GetTextBoxText("txtSourceGeneralLedger");
			paperItemInfo.GenerateLetter = frmItemDetails.GetCheckBoxChecked("cbxGenerateNotificationLetter");
			paperItemInfo.InformationNote = frmItemDetails.GetTextBoxText("txtInformationNote").DefaultIfEmpty("").SafeTrim();
		} catch (Exception ex) {
			var logger = new DBLogger();
			logger.LogErrorMessage(ex, "Error populating item info. Processing will continue.");
			paperItemInfoIncomplete = true;
		}

		return paperItemInfo;
	}

	/// <summary>
	/// Runs the chosen action. It validates the page, checks that the source PDF can still be read,
	/// adds the item through the service, and then archives the PDF and cleans up on success.
	/// </summary>
	private void Submit() {
		var logger = new DBLogger();

		try {
			SubmitAction action = SubmitAction.Cancel;

			// With no action chosen, action stays Cancel but no redirect happens, so the steps
			// below run with isMatch false. Choosing Cancel itself redirects to a fresh page.
			if (!String.IsNullOrWhiteSpace(ddlActions.SelectedValue)) {
				action = (SubmitAction)Enum.Parse(typeof(SubmitAction), ddlActions.SelectedValue);

				if (action == SubmitAction.Cancel) {
					try {
						Response.Redirect("~/AMP/DALSANOCapture.aspx");
					} catch (System.Threading.ThreadAbortException) {
					}
				}
			}

			Page.Validate();
			if (!Page.IsValid) {
				ShowError("Error performing action: " + Validation.GetValidationError(Page));
				return;
			}

			// Verify that we can still read from the pdf file.  If the remote user is still in DALSANO Capture, and attempts
			// to save, DALSANO may not be able to read the file since they have it open in Explorer.
			String errorMessage;
			// The check is made on the original PDF in the shared folder, because that file is
			// moved to the archive after a successful save.
			if (!axFile.IsAccessible(PdfDocument.OriginalPath, out errorMessage)) {
				logger.LogErrorMessage(string.Format("{0} is not accessible, so the item cannot be saved. {1}", ucFolderBrowser.SelectedFilePath, errorMessage));
				ShowError(string.Format("{0} is not accessible. Please make sure that file is not already opened, and try again later.", ucFolderBrowser.SelectedFilePath));
				return;
			}

			var isMatch = action == SubmitAction.Match;

			IX9ImageClearing service = Globals.GetService();

			ClrUser clearingUser = new ClrUser {
				UserID = Globals.CurrentUser.UserID
			};

			ClrPaperItemInfo paperItemInfo = BuildPaperItemInfoFromUserInput();
			if (paperItemInfoIncomplete) {
				ShowError("Error performing action: the item details could not be read completely.");
				return;
			}

			// The archive name is made unique before the service call, so the item records the
			// final name. On a clash, an underscore and a timestamp in the format
			// yyyyMMdd.HH.mm.ss go before the extension, and this repeats while that name also
			// exists.
			String originalDestinationPath = Path.Combine(Globals.PaperCaptureArchiveFolder, PdfDocument.OriginalFilename);
			while (File.Exists(originalDestinationPath)) {
				originalDestinationPath = Path.Combine(Globals.PaperCaptureArchiveFolder, Path.GetFileNameWithoutExtension(PdfDocument.OriginalFilename) + '_' + DateTime.Now.ToString("yyyyMMdd.HH.mm.ss") + Path.GetExtension(PdfDocument.OriginalFilename));
			}
			paperItemInfo.OriginalFilename = Path.GetFileName(originalDestinationPath);

			// isMatch is true only for the Match action.
			ClrResult clrResult = service.AddPaperItem(clearingUser, paperItemInfo, isMatch);


			// Each cleanup step catches its own failure, so a failed move still lets the temporary
			// copies be deleted and the result be shown.
			if (clrResult.ReturnCode == ClrReturnCode.Success) {
				try {
					// move file to archive
					axFile.MoveFileAndRename(PdfDocument.OriginalPath, originalDestinationPath);
				} catch (Exception ex) {
					ShowError("Error moving PDF to archive.", ex);
				}

				try {
					axFile.DeleteFile(PdfDocument.Path);
				} catch (Exception ex) {
					ShowError("Unable to delete temporary pdf file", ex);
				}

				try {
					axFile.DeleteFile(PdfDocument.Path + ".user");
				} catch (Exception ex) {
					ShowError("Unable to delete temporary user file", ex);
				}


				// Only items that come back in this page's category, and not Completed, open
				// the business queue. The return URL brings the user back here afterwards.
				if (clrResult.ItemCategoryID == X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID &&
					 clrResult.ItemStatus != (int)EItemStatus.Completed) {
					// The IDs from the result fall back to their defaults when null. The return
					// URL and button text are URL-encoded so they pass intact as query values.
					String url = String.Format("~/AMP/X9BusinessQueueItem.aspx?returnItemId={0}&itemId=-1&creditItemId=-1&ItemCategoryId={1}&ReturnUrl={2}&ReturnButtonText={3}",
						clrResult.ReturnItemID.GetValueOrDefault(),
						clrResult.ItemCategoryID.GetValueOrDefault(),
						HttpUtility.UrlEncode("~/AMP/DALSANOCapture.aspx"),
						HttpUtility.UrlEncode("Return to DALSANO Capture")
					);
					try {
						Response.Redirect(url);
					} catch (System.Threading.ThreadAbortException) {
					}
					return;
				}

				// Any other successful result posts the service message and shows the saved item
				// read-only.
				ShowError(clrResult.Message);
				DisplayItemDetailsEditor(paperItemInfo, true);
				return;
			}

			// A failed add leaves the user on the details step with the message shown, and the
			// files are left where they are.
			ShowError(clrResult.Message);
		} catch (System.Threading.ThreadAbortException) {
		} catch (Exception ex) {
			ShowError("Unexpected error adding item.", ex);
		}
	}

	/// <summary>
	/// Logs the message as an error when an exception is given, and as information otherwise, then
	/// posts it on the master page. The exception's own text is added only when showExceptionMsg is
	/// true. It also carries non-error text, such as the service message after a save.
	/// </summary>
	private void ShowError(string message, Exception ex = null, bool showExceptionMsg = false) {
		DBLogger logger = new DBLogger("DALSANO Capture");
		if (ex != null) {
			logger.LogErrorMessage(ex, message);
		} else {
			logger.LogInformationMessage(message);
		}

		var masterPage = Master as X9MasterPage;
		if (masterPage != null) {
			if (showExceptionMsg && ex != null) {
				masterPage.PostMessage(message + " " + ex.Message);
			} else {
				masterPage.PostMessage(message);
			}
		}
	}
}
