/*
 * Handles requests for the old license page during its Init event by redirecting to the cisco-v2
 * license page with the original query string attached. It also reads the request's URL parameters
 * and picks a window-specific page from the parent window value.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using DevExpress.Web.ASPxPivotGrid;
using System.Data.SqlClient;
using System.Data.Common;

public partial class licensing_cisco_license : System.Web.UI.Page
{
    HelpersLicenseForm.RequestUrlParams pRequest;

    public licensing_cisco_license()
    {
        // Wiring the handler in the constructor makes the redirect logic run at Init, before Load
        // or any control events.
        this.Init += new EventHandler(licensing_cisco_license_Init);
    }

    private void licensing_cisco_license_Init(object sender, EventArgs e) 
    {
        // Url.Query includes the leading question mark, or is empty when there are no parameters,
        // so it can be appended straight onto each target path.
        string qryString = Request.Url.Query;

        //Remap to new title URL
        Response.Redirect("../cisco-v2/license.aspx" + qryString);

        pRequest = new HelpersLicenseForm.RequestUrlParams(
            Page.Request, 1033
        );

        // Any parent window value other than the two cases below matches no case and triggers no
        // further redirect.
        switch (pRequest.Window)
        {
            //Remap to new title URL
            case HelpersLicenseForm.ParentWindow.TfrmLicenseSplash:
                Response.Redirect("license_TfrmLicenseSplash.aspx" + qryString);
                break;

            case HelpersLicenseForm.ParentWindow.TfrmSettingsEditor:
                Response.Redirect("license_TfrmSettingsEditor.aspx" + qryString);
                break;
        }
    }
}
