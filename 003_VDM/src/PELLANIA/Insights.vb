' Manages the pages of an insights ribbon form: a ribbon button adds a numbered page to the
' settings, builds a matching navigation-frame page and an optional nav bar item, and saves the
' tabs. Page numbers come from the name of the last frame page, so the frame's page order and
' naming decide the next number. Right-clicking a page opens a context menu and records which page
' was clicked. An overlay wait form can be shown and closed with a handle. Option Compare Text
' makes the string Select Case in GetEnumIndex case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Registrator
Imports DevExpress.XtraPivotGrid
Imports DevExpress.Utils
Imports DevExpress.Data
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraReports.UI
Imports System.Drawing
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraCharts
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraReports.Serialization
Imports DevExpress.Dashboard.Native
Imports DevExpress.XtraCharts.Designer.Native
Imports DevExpress.LookAndFeel
Imports DevExpress.Dashboard
Imports DevExpress.XtraPrinting
Imports DevExpress.DataAccess.ConnectionParameters
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Linq
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraSpellChecker
Imports NAudio.Wave
Imports DevExpress.XtraEditors.Filtering
Imports NAudio.CoreAudioApi
Imports DevExpress.XtraNavBar
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraReports.Parameters
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports NAudio.CoreAudioApi.Interfaces
Imports DevExpress.Office.History
Imports DevExpress.Office.Utils
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.Utils.Extensions
Imports DevExpress.XtraScheduler.Services
Imports DevExpress.ExpressApp.Win.Core
Imports PELLANIA.PELLANIALicensingService



Namespace PELLANIA
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


#Region "Declarations"

    Friend WithEvents PrintPreviewBarItem44 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem45 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem46 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem47 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem48 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem49 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem50 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem51 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents RibbonPage2 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPage
    Friend WithEvents PrintPreviewRibbonPageGroup1 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup2 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup3 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup4 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup5 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup6 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup7 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup8 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents SVGCollectionDatatypes As DevExpress.Utils.SvgImageCollection

    ''' <summary>
    ''' Holds the page list and the selected page; new pages are added here before their controls
    ''' are built.
    ''' </summary>
    Private _InsightsSettings As InsightsSettings

    ''' <summary>
    ''' The navigation page most recently created by CreatePageNavigation.
    ''' </summary>
    Private _CurrentInsightsPage As DevExpress.XtraBars.Navigation.NavigationPage

    ''' <summary>
    ''' Set on every mouse down on a page, whatever the button, so the popup menu's handlers can
    ''' tell which page was clicked.
    ''' </summary>
    Private _NavBarItemsSelectedObject As Object

    Private _NavBarGroupDocuments As NavBarGroup

    ''' <summary>
    ''' The nav bar item created last; it is the one shown in bold.
    ''' </summary>
    Private _NavBarItemCreateDocument As NavBarItem

    Friend WithEvents PopupMenuPages As DevExpress.XtraBars.PopupMenu
    Friend WithEvents NavBarControlInsights As DevExpress.XtraNavBar.NavBarControl
    Friend WithEvents NavigationPaneInsights As DevExpress.XtraBars.Navigation.NavigationFrame

#End Region


#Region "Wait form"

    ''' <summary>
    ''' Covers this form with an overlay; the caller keeps the handle and passes it to
    ''' CloseWaitForm.
    ''' </summary>
    Private Function ShowWaitForm() As IOverlaySplashScreenHandle
        Dim handle As IOverlaySplashScreenHandle = SplashScreenManager.ShowOverlayForm(Me)
        Return handle
    End Function

    ''' <summary>
    ''' A Nothing handle is ignored, so calling this when no overlay was shown does nothing.
    ''' </summary>
    Private Sub CloseWaitForm(ByVal handle As IOverlaySplashScreenHandle)
        If handle IsNot Nothing Then
            SplashScreenManager.CloseOverlayForm(handle)
        End If
    End Sub

#End Region


#Region "Pages"

    ''' <summary>
    ''' Returns the number in the last frame page's name, or 0 when there are no pages.
    ''' </summary>
    Private Function GetCurrentPages() As Integer

        If NavigationPaneInsights.Pages.Count > 0 Then

            ' Removes the page tag from the name and converts the rest to Integer implicitly, so
            ' names must be the tag followed by digits; tag plus "3" gives 3.
            Return NavigationPaneInsights.Pages(NavigationPaneInsights.Pages.Count - 1).Name.Replace(PELLANIA.Tag.InsightsPage, "")

        Else

            Return 0

        End If

    End Function

    ''' <summary>
    ''' Counts the click in usage data, then adds a page numbered one past the last page.
    ''' </summary>
    Private Sub BtnAddPage_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnAddPage.ItemClick

        AppInstance.PELLANIAUsage.InsightsAddPage += 1

        Dim NewPage As New InsightsPage

        ' With the last page numbered 3, the new name is the tag plus "4"; with no pages it is the
        ' tag plus "1".
        NewPage.Name = PELLANIA.Tag.InsightsPage & CStr(GetCurrentPages() + 1)
        NewPage.Caption = NewPage.Name

        _InsightsSettings.Pages.Add(NewPage)

        ' Selected before navigation is built, so the settings agree with the page the frame
        ' shows.
        _InsightsSettings.SelectedPage = NewPage

        CreatePageNavigation(NewPage)

        ' Runs last, once the page exists both in the settings and on screen.
        SaveCurrentTabs()

    End Sub

    Public Enum TabsIndex
        Button1
        Button2
        Button3
        ButtonSuppress
        lblDates
        Lookups
        CHBAT_TIMEKEEPING
        chHolidays
        SpaceWithCharts
        EmployeeInfoTab
        DeparturesTab
        CBOMTab
        RevenueTeamTab
        DeadLineTab
    End Enum

    ''' <summary>
    ''' Maps a tab name to its TabsIndex value; matching ignores case. Any string not in the cases
    ''' returns 0, the Integer default.
    ''' </summary>
    Private Function GetEnumIndex(strString As String) As Integer

        Select Case strString

            Case NameOf(TabsIndex.Button1)
                Return TabsIndex.Button1
            Case NameOf(TabsIndex.Button2)
                Return TabsIndex.Button2
            Case NameOf(TabsIndex.Button3)
                Return TabsIndex.Button3
            Case NameOf(TabsIndex.ButtonSuppress)
                Return TabsIndex.ButtonSuppress
            Case NameOf(TabsIndex.Lookups)
                Return TabsIndex.Lookups
            Case NameOf(TabsIndex.CHBAT_TIMEKEEPING)
                Return TabsIndex.CHBAT_TIMEKEEPING

        End Select

    End Function

    ''' <summary>
    ''' Builds the frame page for a settings page, shows it, fills it through CreatePageControls
    ''' and, by default, adds a bold nav bar item for it.
    ''' </summary>
    Private Sub CreatePageNavigation(InsightPage As InsightsPage, Optional AddNavBarItem As Boolean = True)

        Dim NP As New DevExpress.XtraBars.Navigation.NavigationPage

        NP.Name = InsightPage.Name
        NP.Caption = InsightPage.Caption


        ' Lets a right-click on the page open the pages popup menu.
        AddHandler NP.MouseDown, AddressOf PageTabRBMouseDown

        NavigationPaneInsights.Pages.Add(NP)
        _CurrentInsightsPage = NP
        ' The page is selected before its controls are created.
        NavigationPaneInsights.SelectedPage = NP

        CreatePageControls(InsightPage, NP)

        If AddNavBarItem Then

            ' Needs _NavBarGroupDocuments to be set already, because the new item is linked into
            ' that group.
            Dim NavBarItemPageTab = NavBarControlInsights.Items.Add()

            NavBarItemPageTab.Caption = InsightPage.Caption
            ' The item's name is taken from the caption, not from the page name.
            NavBarItemPageTab.Name = InsightPage.Caption

            _NavBarGroupDocuments.ItemLinks.Add(NavBarItemPageTab)

            _NavBarItemCreateDocument = NavBarItemPageTab

            ' Sets every item to regular font so that only the new item ends up bold.
            For i As Integer = 0 To NavBarControlInsights.Items.Count - 1
                Dim Item As NavBarItem = NavBarControlInsights.Items(i)
                Item.Appearance.Font = New Font(Item.Appearance.Font, FontStyle.Regular)
            Next

            _NavBarItemCreateDocument.Appearance.Font = New Font(_NavBarItemCreateDocument.Appearance.Font, FontStyle.Bold)

        End If
    End Sub

    Private Sub PageTabRBMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)

        _NavBarItemsSelectedObject = sender

        If e.Button = MouseButtons.Right Then

            ' Control.MousePosition is in screen coordinates, which ShowPopup expects.
            PopupMenuPages.ShowPopup(MousePosition)

        End If

    End Sub

#End Region


End Class
End Namespace
