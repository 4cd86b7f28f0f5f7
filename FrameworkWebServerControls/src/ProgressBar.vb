' Builds ASP.NET server controls plus an HTTP handler that serves their generated images.
' ProgressBar and EmailMasker draw a Bitmap during PreRender, store it in the application Cache
' under a fresh key, and set ImageUrl to file.axd with that key. ProgressBarHandler answers those
' requests by finding the key in Cache and streaming the bitmap as JPEG. ScrollPanel,
' GoBackButton, ExportPanel and ErrorCheckTextBox stand apart from that path: they set panel
' overflow styles, redirect back to a remembered referring page, send panel contents with an
' Office content type, and keep textbox text under their own view state key. Most properties read
' ViewState first and fall back to a field default.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI.WebControls
Imports System.Web.UI.Design
Imports System.Security.Permissions
<ToolboxData("<{0}:ScrollPanel runat=server />"), DefaultProperty("Text")> _
Public Class ScrollPanel
    Inherits System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Defaults returned when ViewState holds nothing; no code in this class assigns them, so both
    ''' stay False.
    ''' </summary>
    Private mHScroll As Boolean = False
    Private mVScroll As Boolean = False
    <Category("ScrollPanel"), Bindable(True)> _
    Public Property HorizontalScrollBars() As Boolean
        Get
            ' Once the setter has run, the ViewState value wins and survives postbacks; until then
            ' the field default is returned.
            If Not ViewState("HScroll") Is Nothing Then
                Return CType(ViewState("HScroll"), Boolean)
            Else
                Return mHScroll
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("HScroll") = Value
        End Set
    End Property
    <Category("ScrollPanel"), Bindable(True)> _
    Public Property VerticalScrollBars() As Boolean
        Get
            If Not ViewState("VScroll") Is Nothing Then
                Return CType(ViewState("VScroll"), Boolean)
            Else
                Return mVScroll
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("VScroll") = Value
        End Set
    End Property
    ''' <summary>
    ''' Style attributes added to the writer before the base render are emitted on the panel's
    ''' opening tag. Scrolling is enabled only when both Height and Width are set, so with either
    ''' one missing the two scroll flags have no effect; each flag adds a per-axis overflow on top
    ''' of the general overflow auto.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        MyBase.AddAttributesToRender(output)
        If Not Me.Height.IsEmpty Then
            If Not Me.Width.IsEmpty Then
                output.AddStyleAttribute("overflow", "auto")
                If HorizontalScrollBars Then output.AddStyleAttribute("overflow-x", "auto")
                If VerticalScrollBars Then output.AddStyleAttribute("overflow-y", "auto")
            End If
        End If
        MyBase.Render(output)
    End Sub
End Class
Public Class ProgressBarHandler
    Implements IHttpHandler
    ''' <summary>
    ''' Returning False makes ASP.NET use a new handler instance for every request.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' If the key is absent or empty, or no Cache entry exists for it (never inserted, or dropped
    ''' after 20 idle minutes), nothing is written and the response comes back empty.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim strKey As String = context.Request.QueryString("key")
        If Not strKey Is Nothing Then
            If strKey.Length > 0 Then
                If Not context.Cache(strKey) Is Nothing Then
                    Try
                        ' The cached objects are the Bitmaps inserted by ProgressBar and
                        ' EmailMasker, re-encoded as JPEG on each request; any exception from the
                        ' cast or the encoding is caught and discarded, leaving whatever had
                        ' already been written.
                        Dim img As Bitmap = CType(context.Cache(strKey), Bitmap)
                        context.Response.ContentType = "image/jpeg"
                        img.Save(context.Response.OutputStream, ImageFormat.Jpeg)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub
End Class
Public Class ProgressBarDesigner
    Inherits System.Web.UI.Design.ControlDesigner
    ''' <summary>
    ''' Shown on the design surface instead of the real image, which only exists after PreRender
    ''' puts a bitmap in the runtime Cache.
    ''' </summary>
    Public Overrides Function GetDesignTimeHtml() As String
        Return "<font color='Red' face='Verdana' size='2'><b>[Progress Bar]</b></font>"
    End Function
End Class


<Designer(GetType(ProgressBarDesigner), _
    GetType(IDesigner)), DefaultProperty("Text"), ToolboxData("<{0}:ProgressBar runat=server />")> _
Public Class ProgressBar : Inherits System.Web.UI.WebControls.Image : Implements INamingContainer
    ''' <summary>
    ''' Horizontal fills from the left edge; Vertical fills upward from the bottom edge (see
    ''' PaintBar).
    ''' </summary>
    Enum BarOrientation
        Horizontal
        Vertical
    End Enum


    Dim mPage As New System.Web.UI.Page
    Dim mBorderColor As Color = Color.Black
    Dim mBarColor As Color = Color.Blue
    Dim mBackColor As Color = Color.Green


    ''' <summary>
    ''' Fallback values used until the matching property is set; the sizes are taken as pixels when
    ''' drawing.
    ''' </summary>
    Dim mCompletePercentage As Decimal = 10 'Initial Percentage Completion
    Dim mText As String
    Dim mWidth As Unit = Unit.Pixel(100)
    Dim mHeigth As Unit = Unit.Pixel(10)
    Dim mBarBorderWidth As Unit = Unit.Pixel(4)
    Dim mBarO As BarOrientation = BarOrientation.Horizontal


    ''' <summary>
    ''' Every Bar* property follows the same pattern: the ViewState object, implicitly converted to
    ''' the property type, or else the field default.
    ''' </summary>
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property BarBorderColor() As Color
        Get
            If Not ViewState("BorderColor") Is Nothing Then
                Return ViewState("BorderColor")
            Else
                Return mBorderColor
            End If
        End Get
        Set(ByVal Value As Color)
            ViewState("BorderColor") = Value
        End Set
    End Property
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property BarBackColor() As Color
        Get
            If Not ViewState("BackColor") Is Nothing Then
                Return ViewState("BackColor")
            Else
                Return mBackColor
            End If
        End Get
        Set(ByVal Value As Color)
            ViewState("BackColor") = Value
        End Set
    End Property
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property Orientation() As BarOrientation
        Get
            If Not ViewState("BarO") Is Nothing Then
                Return ViewState("BarO")
            Else
                Return mBarO
            End If
        End Get
        Set(ByVal Value As BarOrientation)
            ViewState("BarO") = Value
        End Set
    End Property
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property BarColor() As Color
        Get
            If Not ViewState("BarColor") Is Nothing Then
                Return ViewState("BarColor")
            Else
                Return mBarColor
            End If
        End Get
        Set(ByVal Value As Color)
            ViewState("BarColor") = Value
        End Set
    End Property
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property BarWidth() As Unit
        Get
            If Not ViewState("BarWidth") Is Nothing Then
                Return ViewState("BarWidth")
            Else
                Return mWidth
            End If
        End Get
        Set(ByVal Value As Unit)
            ViewState("BarWidth") = Value
        End Set
    End Property
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property BarHeigth() As Unit
        Get
            If Not ViewState("BarHeigth") Is Nothing Then
                Return ViewState("BarHeigth")
            Else
                Return mHeigth
            End If
        End Get
        Set(ByVal Value As Unit)
            ViewState("BarHeigth") = Value
        End Set
    End Property
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property BarBorderWidth() As Unit
        Get
            If Not ViewState("BarBorderWidth") Is Nothing Then
                Return ViewState("BarBorderWidth")
            Else
                Return mBarBorderWidth
            End If
        End Get
        Set(ByVal Value As Unit)
            ViewState("BarBorderWidth") = Value
        End Set
    End Property

    ''' <summary>
    ''' Not clamped; PaintBar treats it as a share of 100, so values outside 0 to 100 draw a bar
    ''' that is empty or overfilled.
    ''' </summary>
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Property Percentage() As Decimal
        Get
            If Not ViewState("Percentage") Is Nothing Then
                Return CType(ViewState("Percentage"), Decimal)
            Else
                Return mCompletePercentage
            End If
        End Get
        Set(ByVal Value As Decimal)
            ViewState("Percentage") = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept only in a field, not ViewState, so it must be set again on every request; none of the
    ''' drawing routines read it.
    ''' </summary>
    <Category("ProgressBar"), Bindable(True), DefaultValue("")> Public Overloads Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal Value As String)
            mText = Value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        MyBase.Render(output)
    End Sub
    ''' <summary>
    ''' Bitmap size uses only the numeric part of BarWidth and BarHeigth, whatever the unit type, so
    ''' 100px and 100% both give 100 pixels; fractional values are rounded by the implicit
    ''' conversion to Integer.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        'Draw a Progress Bar Image
        Dim imgB As Bitmap
        Dim g As Graphics
        Dim sz As Size
        sz = New Size(BarWidth.Value, BarHeigth.Value)
        imgB = New Bitmap(sz.Width, sz.Height)
        g = Graphics.FromImage(imgB)
        ' This white clear is fully covered, because PaintBackGround fills the whole bitmap area
        ' next.
        g.Clear(Color.White)

        DrawProgessBar(g)
        ' Only the Graphics is disposed; the Bitmap stays alive and is owned by the Cache entry
        ' inserted below.
        g.Dispose()

        ' The prefix keeps progress bar and e-mail masker entries apart in the shared Cache, and
        ' a new key for each render keeps one user's image from replacing another's; an entry
        ' unused for 20 minutes is dropped. ProgressBarHandler reads this same "key" parameter
        ' back from Cache, so it has to be the handler answering file.axd.
        Dim strkey As String = "PBar" + Me.UniqueID + Guid.NewGuid().ToString("N")
        Page.Cache.Insert(strkey, imgB, Nothing, Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(20))
        ' With Percentage 10 the alt text reads "Progress Bar @ 10%".
        Me.AlternateText = "Progress Bar @ " & Percentage.ToString & "%"
        ' ResolveUrl turns the relative file.axd path into one based on the directory of the page
        ' or user control that holds this control.
        Me.ImageUrl = Me.ResolveUrl(String.Format("file.axd?key={0}", strkey))
    End Sub

    ''' <summary>
    ''' Order matters, since each stage paints over the one before: background, then the filled
    ''' portion, then the border on top.
    ''' </summary>
    Private Sub DrawProgessBar(ByRef g As Graphics)
        PaintBackGround(g)
        PaintBar(g)
        DrawBorders(g)
    End Sub
    ''' <summary>
    ''' The pen is centred on the rectangle outline, and the right and bottom edges sit at BarWidth
    ''' and BarHeigth, one past the last pixel. Half of each border line therefore falls outside the
    ''' bitmap and is clipped: with the default width 4, about 2 pixels show on each side.
    ''' </summary>
    Private Sub DrawBorders(ByRef g As Graphics)
        Dim p As New Pen(BarBorderColor)
        p.Width = BarBorderWidth.Value
        Dim r As Rectangle = New Rectangle(0, 0, BarWidth.Value, BarHeigth.Value)
        g.DrawRectangle(p, r)
        p.Dispose()
    End Sub
    Private Sub PaintBackGround(ByRef g As Graphics)
        Dim location As Double = 0
        Dim width As Double = 0
        Dim height As Double = 0
        Dim xCordinate As Double = 0
        Dim yCordinate As Double = 0

        xCordinate = location
        ' height is still 0 here, so the background rectangle starts at the top-left corner.
        yCordinate = height
        width = Me.BarWidth.Value
        height = Me.BarHeigth.Value

        Dim r As RectangleF = New RectangleF(xCordinate, yCordinate, width, height)
        Dim b As New SolidBrush(BarBackColor)
        g.FillRectangle(b, r)
        b.Dispose()
    End Sub
    Private Sub PaintBar(ByRef g As Graphics)
        Dim location As Double = 0
        Dim width As Double = 0
        Dim fillWidth As Double = 0
        Dim height As Double = 0
        Dim barHeight As Double = 0
        Dim xCordinate As Double = 0
        Dim yCordinate As Double = 0

        xCordinate = location
        yCordinate = height
        width = Me.BarWidth.Value
        ' Reduces to width times Percentage over 100. With width 100 and Percentage 10: 100 − 100
        ' × 0.9 = 10 pixels filled. Above 100 the rectangle is wider than the bitmap and is
        ' clipped at its edge.
        fillWidth = width - Me.BarWidth.Value * System.Convert.ToDouble(((100 - Percentage) / 100))
        height = Me.BarHeigth.Value
        ' Same reduction for the vertical case: height 10 and Percentage 10 give a barHeight of 1.
        barHeight = height - Me.BarHeigth.Value * System.Convert.ToDouble(((100 - Percentage) / 100))
        Dim r As RectangleF
        If Orientation = BarOrientation.Horizontal Then
            r = New RectangleF(xCordinate, yCordinate, fillWidth, height)
        End If
        If Orientation = BarOrientation.Vertical Then
            ' Anchors the bar to the bottom. With height 10 and barHeight 1, y is 9, so only the
            ' bottom pixel row is filled.
            yCordinate = height - barHeight
            r = New RectangleF(xCordinate, yCordinate, width, barHeight)
        End If
        Dim b As New SolidBrush(BarColor)
        g.FillRectangle(b, r)
        b.Dispose()
    End Sub
End Class
<ToolboxData("<{0}:GoBackButton runat=server> </{0}:GoBackButton>"), DefaultProperty("Text")> Public Class GoBackButton : Inherits System.Web.UI.WebControls.Button : Implements INamingContainer


    ''' <summary>
    ''' Built once in the constructor from UniqueID as it stands at that moment, before the control
    ''' is placed on a page; it indexes this button's own ViewState.
    ''' </summary>
    Private mBackPathKey As String
    Public Sub New()
        MyBase.New()
        mBackPathKey = Me.UniqueID + "BackPath"
    End Sub
    ''' <summary>
    ''' Stored without the question mark and returned with one: "id=5&amp;x=1" gives
    ''' "?id=5&amp;x=1". When unset, an empty string is returned, so the redirect uses the bare
    ''' path.
    ''' </summary>
    <Category("Data"), DefaultValue(""), Bindable(True), Browsable(True)> _
    Public Property BackQueryParameters() As String
        Get
            If ViewState("QParams") Is Nothing Then Return String.Empty
            Return "?" + CType(ViewState("QParams"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("QParams") = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the recorded back path, resolved, or the resolved application root when nothing has
    ''' been recorded yet.
    ''' </summary>
    Private Function GetBackPathKey() As String
        If ViewState(mBackPathKey) Is Nothing Then
            Return Me.ResolveUrl("~/")
        Else
            Return Me.ResolveUrl(CType(ViewState(mBackPathKey), String))
        End If
    End Function
    ''' <summary>
    ''' Rejects an empty referrer path and one equal to the current back target. For an application
    ''' at /app with nothing stored, a referrer of "/app/" equals ResolveUrl("~/") and is not
    ''' recorded, while "/app/list.aspx" is.
    ''' </summary>
    Private Function ValidReferrer(ByVal refURL As String) As Boolean
        If refURL.Length > 0 Then
            If refURL = GetBackPathKey() Then
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Records the referrer only on a non-postback request, because on a postback the referrer
    ''' would be this page itself. Keeping it in ViewState carries it to the postback that fires
    ''' Click. AbsolutePath drops the referrer's query string, so any parameters must come from
    ''' BackQueryParameters.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)
        If Not Page.Request.UrlReferrer Is Nothing Then
            If Not Page.IsPostBack Then
                If ValidReferrer(Page.Request.UrlReferrer.AbsolutePath) Then
                    ViewState(mBackPathKey) = Page.Request.UrlReferrer.AbsolutePath
                End If
            End If
        End If
    End Sub
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        MyBase.Render(output)
    End Sub

    ''' <summary>
    ''' Response.Redirect stops further page processing. When no path was recorded, a click is just
    ''' an ordinary postback.
    ''' </summary>
    Private Sub GoBackButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        If Not ViewState(mBackPathKey) Is Nothing Then
            Page.Response.Redirect(Me.ResolveUrl(CType(ViewState(mBackPathKey), String)) & BackQueryParameters)
        End If
    End Sub
End Class
<ToolboxData("<{0}:ExportPanel runat=server/>"), DefaultProperty("ExportApplication")> Public Class ExportPanel : Inherits System.Web.UI.WebControls.Panel : Implements INamingContainer


    Public Enum ExportType
        HTML
        WORD
        EXCEL
        POWERPOINT
    End Enum


    ''' <summary>
    ''' Plain fields, not ViewState, so they must be set on every request, for example in markup.
    ''' ExportApplication defaults to the first enum value, HTML, which makes the panel render
    ''' normally.
    ''' </summary>
    Dim mAppType As ExportType
    Dim mFileName As String
    Dim mOpenInBrowser As Boolean


    <Category("ExportPanel"), Bindable(True), DefaultValue("")> Public Property ExportApplication() As ExportType
        Get
            Return mAppType
        End Get
        Set(ByVal Value As ExportType)
            mAppType = Value
        End Set
    End Property
    <Category("ExportPanel"), Bindable(True), DefaultValue("")> Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal Value As String)
            mFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' HTML output always counts as inline, whatever was set.
    ''' </summary>
    <Category("ExportPanel"), Bindable(True), DefaultValue("")> Public Property OpenInBrowser() As Boolean
        Get
            If ExportApplication = ExportType.HTML Then Return True
            Return mOpenInBrowser
        End Get
        Set(ByVal Value As Boolean)
            mOpenInBrowser = Value
        End Set
    End Property

    ''' <summary>
    ''' For Office types, Response.Clear discards markup the page has already buffered, and
    ''' Response.End stops output after this panel. The client therefore receives only the HTML
    ''' wrapper and the children, tagged with an Office content type and an inline or attachment
    ''' disposition.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        If ExportApplication = ExportType.HTML Then
            MyBase.Render(output)
        Else
            Page.Response.Clear()
            Page.Response.Write("<html><head></head><body>")
            'Set Formatting/Doc Type 
            Dim strCDis As String = "attachment"
            Dim strExt As String
            If OpenInBrowser Then
                strCDis = "inline"
            End If
            If ExportApplication = ExportType.EXCEL Then
                strExt = ".xls"
                Page.Response.ContentType = "application/ms-excel"
            End If
            If ExportApplication = ExportType.POWERPOINT Then
                strExt = ".ppt"
                Page.Response.ContentType = "application/ms-powerpoint"
            End If
            If ExportApplication = ExportType.WORD Then
                strExt = ".doc"
                Page.Response.ContentType = "application/ms-word"
            End If
            ' Trimmed and lower-cased, with the extension appended only if missing: "Q3 Sales "
            ' with EXCEL becomes "q3 sales.xls", and "Report.XLS" becomes "report.xls" unchanged.
            Dim strFN As String = FileName.Trim.ToLower
            If Not strFN.EndsWith(strExt) Then strFN += strExt
            Page.Response.AddHeader("Content-Disposition", strCDis & ";filename=" & strFN)
            ' Only the child controls are written, so the panel's own div and its attributes are
            ' left out of the export.
            MyBase.RenderChildren(output)
            Page.Response.Write("</body></html>")
            Page.Response.End()
        End If
    End Sub
End Class
<DefaultProperty("Text"), ToolboxData("<{0}:ErrorCheckTextBox runat=server />")> Public Class ErrorCheckTextBox : Inherits System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' ID is read when this field initializer runs during construction, so the key reflects the ID
    ''' at that moment.
    ''' </summary>
    Private VWKey As String = "ErrChecker" & Me.ID
    Private mText As String = String.Empty
    ''' <summary>
    ''' Reads and writes go to VWKey in ViewState rather than the base TextBox storage; the getter
    ''' falls back to an empty string.
    ''' </summary>
    <Category("Appearance"), DefaultValue(""), Bindable(True)> Public Overrides Property Text() As String
        Get
            If Me.ViewState(VWKey) Is Nothing Then
                Return mText
            Else
                Return CType(ViewState(VWKey), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState(VWKey) = Value
        End Set
    End Property
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        MyBase.Render(output)
    End Sub
End Class
<DefaultProperty("Text"), _
 ToolboxData("<{0}:EmailMasker runat=server />")> _
Public Class EmailMasker : Inherits System.Web.UI.WebControls.Image : Implements INamingContainer

    ''' <summary>
    ''' 10-point Verdana; the string "10" is converted implicitly to the Single size argument.
    ''' </summary>
    Dim mFont As Font = New Font("verdana", "10")
    Dim mFontColor As Color = Color.Black
    Dim mBackColor As Color = Color.White
    Dim mText As String = String.Empty



    <Category("EmailMasker"), Bindable(True), DefaultValue("")> Public Property MaskFont() As Font
        Get
            If Not ViewState("FontSettings") Is Nothing Then
                Return CType(ViewState("FontSettings"), Font)
            Else
                Return mFont
            End If
        End Get
        Set(ByVal Value As Font)
            ViewState("FontSettings") = Value
        End Set
    End Property
    <Category("EmailMasker"), Bindable(True), DefaultValue("")> Public Property MaskFontColor() As Color
        Get
            If Not ViewState("FontColor") Is Nothing Then
                Return ViewState("FontColor")
            Else
                Return mFontColor
            End If
        End Get
        Set(ByVal Value As Color)
            ViewState("FontColor") = Value
        End Set
    End Property
    <Category("EmailMasker"), Bindable(True), DefaultValue("")> Public Property MaskBackColor() As Color
        Get
            If Not ViewState("BackColor") Is Nothing Then
                Return ViewState("BackColor")
            Else
                Return mBackColor
            End If
        End Get
        Set(ByVal Value As Color)
            ViewState("BackColor") = Value
        End Set
    End Property
    <Category("EmailMasker"), Bindable(True), DefaultValue("")> Public Overloads Property Text() As String
        Get
            If ViewState("EmailText") Is Nothing Then
                Return mText
            Else
                Return CType(ViewState("EmailText"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("EmailText") = Value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        MyBase.Render(output)

    End Sub
    ''' <summary>
    ''' The bitmap is 100 by 10 pixels unless Width or Height is set, using only the numeric part of
    ''' each Unit. The page markup carries just the image URL, never Text itself. Text longer or
    ''' taller than the bitmap is cut off at its edges, so Width and Height have to be sized to the
    ''' text and font.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        Dim imgB As Bitmap
        Dim g As Graphics
        Dim sz As Size
        Dim ctrlWidth As Double = 100
        Dim ctrlHeigth As Double = 10
        If Not (Me.Width.IsEmpty) Then
            ctrlWidth = Me.Width.Value
        End If
        If Not (Me.Height.IsEmpty) Then
            ctrlHeigth = Me.Height.Value
        End If

        sz = New Size(ctrlWidth, ctrlHeigth)
        imgB = New Bitmap(sz.Width, sz.Height)
        g = Graphics.FromImage(imgB)
        g.Clear(Me.MaskBackColor)
        DrawText(g)
        g.Dispose()

        ' A new key for each render, as in ProgressBar, so no user is served another's image.
        Dim strkey As String = "EMask" + Me.UniqueID + Guid.NewGuid().ToString("N")
        ' After 20 minutes without a request the entry is dropped, and file.axd then returns an
        ' empty response for this key.
        Page.Cache.Insert(strkey, imgB, Nothing, Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(20))
        Me.ImageUrl = Me.ResolveUrl(String.Format("file.axd?key={0}", strkey))
    End Sub
    Private Sub DrawText(ByRef g As Graphics)
        Dim b As New SolidBrush(Me.MaskFontColor)
        ' Drawn once at the top-left origin with no wrapping or scaling.
        g.DrawString(Me.Text, Me.MaskFont, b, 0, 0)
        b.Dispose()
    End Sub
End Class
