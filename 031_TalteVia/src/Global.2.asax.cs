using System;
using System.Data.SqlClient;
using System.Web.UI;

/// <summary>
/// Delegate definition
/// </summary>
public delegate void BrowseEventHandler(
    object sender,
    GaltaVia.BrowseEventArgs bea);
