' Builds the shared page frame for the site. On every load it sets the request thread's formatting
' culture from the browser's first preferred language and reads the site name and device-type list
' from the SiteSettings table. It shows the name in Label1, and on the first (non-postback)
' request it reshapes Menu1 to match the listed devices. Page_Load fills the DeviceType field and
' UpdateMenu reads it, so UpdateMenu depends on Page_Load having run first in the same request.
' For each known top-level menu item, UpdateMenu clears the submenu and then either links the item
' straight to one device page or adds one submenu entry per device, depending on how many parts
' the semicolon split yields. Any exception raised inside the load logic is written to the log
' through CGlobal rather than shown on the page.
Imports System.Configuration
Imports Syncfusion.Web.UI.WebControls.Tools
Imports System.Globalization
Imports System.Threading
Imports System.Data.SqlClient

Public Class MasterPage
    Inherits System.Web.UI.MasterPage

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    ''' <summary>
    ''' Receives the site name from SiteSettings; if the name is empty or NULL, it keeps the text
    ''' given in markup.
    ''' </summary>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Navigation menu whose top-level items are found by their text and rewritten by UpdateMenu.
    ''' </summary>
    Protected WithEvents Menu1 As Global.Syncfusion.Web.UI.WebControls.Tools.Menu
    Protected WithEvents ContentPlaceHolder1 As Global.System.Web.UI.WebControls.ContentPlaceHolder
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Used only for its Log method when Page_Load catches an exception.
    ''' </summary>
    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Device list read by Page_Load and consumed by UpdateMenu. The page instance is new for each
    ''' request, so this value starts empty every time until the query fills it.
    ''' </summary>
    Dim DeviceType As String = ""

    ''' <summary>
    ''' Typed access to the request's profile, cast to the default profile type.
    ''' </summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Typed access to the running application object, cast to the site's global.asax class.
    ''' </summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The WGRDataConnectionString entry must exist in configuration. This line runs before the
        ' Try, so a failure here is not passed to the log handler below.
        Dim connStr As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        Dim Sitename As String
        ' There is no WHERE clause, so every row of SiteSettings is returned and the loop below
        ' keeps only the last one.
        Dim queryString As String = "SELECT Sitename,DeviceType from SiteSettings"

        Try
            Dim lang As String = ""
            ' UserLanguages is Nothing when the browser sends no Accept-Language header. Only the
            ' first entry, the most preferred one, is used.
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then lang = Request.UserLanguages(0)
            ' Sets only CurrentCulture, which controls number and date formatting, not
            ' CurrentUICulture. For example, "de-DE" makes later formatting on this thread use
            ' German separators.
            If lang <> "" Then Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(lang)

            ' Using disposes the connection even when the query throws.
            Using connection As New SqlConnection(connStr)
                connection.Open()

                Dim command As New SqlCommand(queryString, connection)

                Dim reader As SqlDataReader = command.ExecuteReader()

                ' Reset before reading so that an empty table leaves Sitename empty and Label1
                ' unchanged.
                Sitename = ""
                ' When there are several rows, each one overwrites both values, so the last row
                ' returned wins.
                Do While reader.Read()
                    ' A NULL site name becomes the empty string, which later leaves Label1
                    ' unchanged.
                    Sitename = IIf(reader.Item(0) Is DBNull.Value, "", reader.Item(0))
                    ' DeviceType is the semicolon-separated device type list.
                    DeviceType = reader.Item(1)

                Loop
                ' Default when the table is empty or the column is blank. It has no semicolon, so
                ' the split in UpdateMenu yields one part (UBound 0). Each matching menu then gets
                ' a single WGR/WTR child, and the top item keeps the link it has in markup.
                If DeviceType = "" Then DeviceType = "WGR/WTR"
                ' An empty name leaves the Label1 text from markup in place.
                If Sitename <> "" Then
                    Label1.Text = Sitename
                End If

                connection.Close()
            End Using

            ' The menu is built only on the first request. On postbacks DeviceType is still read,
            ' but nothing here uses it.
            If IsPostBack = False Then
                UpdateMenu()
            End If
        Catch ex As Exception
            ' Culture, query and menu-building errors all end up here. The remaining steps of the
            ' Try are skipped and the page still renders.
            globalObject.Log("Page_Load() Error;" + ex.Message(), "WGRWebApp", "Masterpage.master.vb")
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the submenus of known top-level items from DeviceType, and the split count decides
    ''' the layout. UBound 1 (two parts, e.g. "WFM;") links the top item straight to that device's
    ''' page and leaves its submenu empty. UBound above 1 (e.g. "WGR/WTR;WFM;", three parts) adds
    ''' one child per matching device and points the top item at its first child. UBound 0 (no
    ''' semicolon) adds the children but keeps the top item's own link.
    ''' </summary>
    Public Sub UpdateMenu()

        ' Split on ";" keeps empty pieces, so a trailing semicolon counts as a part: "WFM;" splits
        ' into "WFM" and "", giving UBound 1.
        Dim DeviceTypeList() As String = DeviceType.Split(";")
        If DeviceTypeList.Length = 0 Then Return

        ' Contains is a substring test on the whole string, not on the split parts. Without WSTM
        ' the fourth top-level item is removed. This happens before the loop, so the loop's Count
        ' and indexes already reflect the removal.
        If DeviceType.Contains("WSTM") = False Then
            Menu1.Items.RemoveAt(3)
        End If


        ' Items are matched by their visible text, so renaming an item in markup stops it from
        ' being rebuilt here.
        For i As Integer = 0 To Menu1.Items.Count - 1
            Dim item_text As String = Menu1.Items(i).Text

            If item_text = "Readings" Then
                ' Clearing discards any children defined in markup. The If blocks below then
                ' define the whole submenu, and their order decides which child comes first.
                Dim containner As Syncfusion.Web.UI.WebControls.Tools.MenuControl.MenuNodeContainerBase = Menu1.Items(i).SubMenu
                containner.Clear()

                ' With UBound 1, more than one block can still match (e.g. "WGR/WTR;WFM"). Each
                ' later match overwrites the top item's link, so the last matching block wins:
                ' here Readings ends on Default_Freezer.aspx.
                If DeviceType.Contains("WGR/WTR") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Default_WGR.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WGR/WTR"
                        subitem.SetNavigateUrl("~/Default_WGR.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Default_Freezer.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WFM"
                        subitem.SetNavigateUrl("~/Default_Freezer.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Default_ST.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WSTM"
                        subitem.SetNavigateUrl("~/Default_ST.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Default_UPS.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBM"
                        subitem.SetNavigateUrl("~/Default_UPS.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                ' "WBC" as a substring also matches an entry spelled "WBCM", which is the label
                ' used for the child item.
                If DeviceType.Contains("WBC") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Default_UPS_Current.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBCM"
                        subitem.SetNavigateUrl("~/Default_UPS_Current.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                ' Points the top item at its first child, which is the first matching device in
                ' block order. For example, "WFM;WBM;" sends Readings to Default_Freezer.aspx.
                If UBound(DeviceTypeList) > 1 Then
                    Menu1.Items(i).SetNavigateUrl(Menu1.Items(i).Items(0).NavigateUrl)
                End If
            ElseIf item_text = "Status" Then

                ' Status menu: battery and signal pages, rebuilt the same way as Readings.
                Dim containner As Syncfusion.Web.UI.WebControls.Tools.MenuControl.MenuNodeContainerBase = Menu1.Items(i).SubMenu
                containner.Clear()

                ' Three device kinds share one node status page, so this block adds at most one
                ' child even when all three are listed. Or evaluates every test rather than
                ' stopping at the first true one.
                If DeviceType.Contains("WGR/WTR") Or DeviceType.Contains("WFM") Or DeviceType.Contains("WSTM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/NodeStatus.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "Battery and Signal Strength"
                        subitem.SetNavigateUrl("~/NodeStatus.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                ' Battery monitors get their own status page, which is a battery graph.
                If DeviceType.Contains("WBM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Graph_UPS_BatteryStatus.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBM"
                        subitem.SetNavigateUrl("~/Graph_UPS_BatteryStatus.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                ' Same first-child rule as Readings. WBC adds nothing to this menu, so only the
                ' two blocks above can supply children.
                If UBound(DeviceTypeList) > 1 Then
                    Menu1.Items(i).SetNavigateUrl(Menu1.Items(i).Items(0).NavigateUrl)
                End If

            ElseIf item_text = "Graph" Then

                ' Graph menu: same pattern as Readings, with a tooltip on each child describing
                ' what the chart shows.
                Dim containner As Syncfusion.Web.UI.WebControls.Tools.MenuControl.MenuNodeContainerBase = Menu1.Items(i).SubMenu
                containner.Clear()

                If DeviceType.Contains("WGR/WTR") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Graph.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WGR/WTR"
                        subitem.ToolTip = "Display Node data on Chart graph"
                        subitem.SetNavigateUrl("~/Graph.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Graph_Freezer.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WFM"
                        subitem.ToolTip = "Display Voltage, Temperature, Current,Door Switch on 4 chart graph"
                        subitem.SetNavigateUrl("~/Graph_Freezer.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Graph_ST.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WSTM"
                        subitem.ToolTip = "Display Steam Trap Nodes on 2 graph, with axis aligned"
                        subitem.SetNavigateUrl("~/Graph_ST.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Graph_UPS.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBM"
                        subitem.ToolTip = "Display Voltage/Temperature/Resistance on Chart Graph"
                        subitem.SetNavigateUrl("~/Graph_UPS.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBC") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Graph_UPSCurrent.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBCM"
                        subitem.ToolTip = "Display Battery Current on Chart Graph"
                        subitem.SetNavigateUrl("~/Graph_UPSCurrent.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                ' Top item defaults to the first matching device's graph; for example, "WSTM;WBM;"
                ' gives Graph_ST.aspx.
                If UBound(DeviceTypeList) > 1 Then
                    Menu1.Items(i).SetNavigateUrl(Menu1.Items(i).Items(0).NavigateUrl)
                End If
            ElseIf item_text = "Table" Then

                ' Table menu: same device order and rules as Graph, pointing at the table pages.
                Dim containner As Syncfusion.Web.UI.WebControls.Tools.MenuControl.MenuNodeContainerBase = Menu1.Items(i).SubMenu
                containner.Clear()

                If DeviceType.Contains("WGR/WTR") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Table.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WGR/WTR"
                        subitem.ToolTip = "Display WGR/WTR Node data on Table"
                        subitem.SetNavigateUrl("~/Table.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Table_Freezer.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WFM"
                        subitem.ToolTip = "Display Freezer Voltage, Temperature, Current,Door Switch on Table"
                        subitem.SetNavigateUrl("~/Table_Freezer.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Table_ST.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WSTM"
                        subitem.ToolTip = "Display Steam Trap Nodes on Table"
                        subitem.SetNavigateUrl("~/Table_ST.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Table_UPS.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBM"
                        subitem.ToolTip = "Display Battery Voltage/Temperature/Resistance on Table"
                        subitem.SetNavigateUrl("~/Table_UPS.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBC") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/Table_UPSCurrent.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBCM"
                        subitem.ToolTip = "Display Battery Bank current in Table"
                        subitem.SetNavigateUrl("~/Table_UPSCurrent.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                ' For example, "WBM;WBC;" makes Table open Table_UPS.aspx, since WBM is tested
                ' before WBC.
                If UBound(DeviceTypeList) > 1 Then
                    Menu1.Items(i).SetNavigateUrl(Menu1.Items(i).Items(0).NavigateUrl)
                End If
            ElseIf item_text = "Reports" Then
                ' Only steam-trap devices have a report here. There is no first-child redirect for
                ' this menu, so with several devices the top item keeps its own link and shows one
                ' WSTM child; without WSTM the submenu is left empty.
                Dim containner As Syncfusion.Web.UI.WebControls.Tools.MenuControl.MenuNodeContainerBase = Menu1.Items(i).SubMenu
                containner.Clear()

                If DeviceType.Contains("WSTM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/ExeSummary_ST.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WSTM"
                        subitem.ToolTip = "Display Steam trap  Executive Summary Report"
                        subitem.SetNavigateUrl("~/ExeSummary_ST.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

            ElseIf item_text = "Alarm History" Then
                ' Alarm History menu: same pattern and device order as Table, pointing at the
                ' alarm history pages.
                Dim containner As Syncfusion.Web.UI.WebControls.Tools.MenuControl.MenuNodeContainerBase = Menu1.Items(i).SubMenu
                containner.Clear()

                If DeviceType.Contains("WGR/WTR") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/AlarmHistory.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WGR/WTR"
                        subitem.ToolTip = "Display WGR Node Alarm History on Table"
                        subitem.SetNavigateUrl("~/AlarmHistory.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/AlarmHistory_Freezer.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WFM"
                        subitem.ToolTip = "Display Freezer nodes alarm history on Table"
                        subitem.SetNavigateUrl("~/AlarmHistory_Freezer.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/AlarmHistory_ST.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WSTM"
                        subitem.ToolTip = "Display Steam Trap Nodes Alarm history on Table"
                        subitem.SetNavigateUrl("~/AlarmHistory_ST.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/AlarmHistory_UPS.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBM"
                        subitem.ToolTip = "Display Battery Alarm history on Table"
                        subitem.SetNavigateUrl("~/AlarmHistory_UPS.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBC") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/AlarmHistory_UPSCurrent.aspx")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBCM"
                        subitem.ToolTip = "Display Bank Current Alarm history on Table"
                        subitem.SetNavigateUrl("~/AlarmHistory_UPSCurrent.aspx")
                        containner.AddItem(subitem)
                    End If
                End If

                ' For example, "WGR/WTR;WSTM;" makes Alarm History open AlarmHistory.aspx.
                If UBound(DeviceTypeList) > 1 Then
                    Menu1.Items(i).SetNavigateUrl(Menu1.Items(i).Items(0).NavigateUrl)
                End If
            ElseIf item_text = "Configuration" Then

                ' Every device kind shares NodeConfig.aspx and is told apart by the DeviceDetail
                ' query value. WBM maps to "UPS" rather than to its own code.
                Dim containner As Syncfusion.Web.UI.WebControls.Tools.MenuControl.MenuNodeContainerBase = Menu1.Items(i).SubMenu
                containner.Clear()

                If DeviceType.Contains("WGR/WTR") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WGR")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WGR/WTR"
                        subitem.ToolTip = "Display WGR/WTR Node Configuration data"
                        subitem.SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WGR")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WFM")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WFM"
                        subitem.ToolTip = "Display Freezer Voltage, Temperature, Current,Door Switch Configuration data"
                        subitem.SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WFM")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WSTM")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WSTM"
                        subitem.ToolTip = "Display Steam Trap Nodes Configuration data"
                        subitem.SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WSTM")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=UPS")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBM"
                        subitem.ToolTip = "Display Battery Voltage/Temperature/Resistance Configuration data"
                        subitem.SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=UPS")
                        containner.AddItem(subitem)
                    End If
                End If

                If DeviceType.Contains("WBC") Then
                    If UBound(DeviceTypeList) = 1 Then
                        Menu1.Items(i).SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WBC")
                    Else
                        Dim subitem As Syncfusion.Web.UI.WebControls.Tools.MenuItem = New Syncfusion.Web.UI.WebControls.Tools.MenuItem()
                        subitem.Text = "WBCM"
                        subitem.ToolTip = "Display Battery Bank current Configuration data"
                        subitem.SetNavigateUrl("~/NodeConfig.aspx?DeviceDetail=WBC")
                        containner.AddItem(subitem)
                    End If
                End If

                ' Default target is the first matching device's configuration, e.g.
                ' DeviceDetail=WGR whenever WGR/WTR is among several listed devices.
                If UBound(DeviceTypeList) > 1 Then
                    Menu1.Items(i).SetNavigateUrl(Menu1.Items(i).Items(0).NavigateUrl)
                End If
            End If

        Next


    End Sub

End Class
