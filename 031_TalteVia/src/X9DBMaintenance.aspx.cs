/*
 * Code-behind for a maintenance page that derives from AuthorizedPageBase and holds a purge button
 * click handler, which the page markup can bind to.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using MelsaRia.ExceptionHandling;
using MelsaRia.Common;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.Common.User;
using MelsaRia.X9SQL;
using MelsaRia.Common.X9Logging;
using MelsaRia.X9SQL.Query;
using UtilityData.SQLServer;
using UtilityInterface;
using UtilityData;
using UtilityWeb;

public partial class AMP_X9DBMaintenance : AuthorizedPageBase
{
    protected void btnPurge_Click(object sender, EventArgs e)
    {

    }
}
