// Stand-in for the DevExpress pivot grid namespace that license.aspx.cs imports and does not use.
namespace DevExpress.Web.ASPxPivotGrid { }
