' Builds an HTML error report for an exception and its whole InnerException chain, and mails it
' when an SMTP server name is supplied. Both constructors store the exception and mail settings
' and then call SendHtmlError, so creating the object is what sends the mail; ErrorMessage
' rebuilds the same HTML on every read. getHtmlError reads the current HttpContext request and
' session, so it has to run inside an ASP.NET request. Every collection it shows is copied into a
' NameValueCollection with HTML-encoded keys and values and rendered by the shared
' CollectionToHtmlTable overload.
Imports System.Web
Imports System.Web.Mail

Namespace Utility
Public Class ApplicationErrorHandler
  Private mEx As Exception
  ''' <summary>
  ''' mServer decides whether mail goes out: an empty value makes SendHtmlError build the message
  ''' but skip sending.
  ''' </summary>
  Private mEmailAddress, mFromAddress, mSubject, mServer As String

  ' Need to return to user
  Public Sub New(ByVal Ex As Exception, ByVal EmailAddress As String, ByVal FromAddress As String, ByVal Subject As String)
    mEmailAddress = EmailAddress
    mEx = Ex
    mFromAddress = FromAddress
    mSubject = Subject
    ' This constructor leaves the server empty, so only ErrorMessage yields the report; nothing is
    ' mailed.
    mServer = String.Empty
    SendHtmlError()
  End Sub

  Public Sub New(ByVal Ex As Exception, ByVal EmailAddress As String, ByVal FromAddress As String, ByVal Subject As String, ByVal SmtpServer As String)
    mEmailAddress = EmailAddress
    mEx = Ex
    mFromAddress = FromAddress
    mSubject = Subject
    mServer = SmtpServer
    SendHtmlError()
  End Sub

  ''' <summary>
  ''' Rebuilt from mEx on each read, so the Time row shows the read time, and it needs a current
  ''' HttpContext.
  ''' </summary>
  Public ReadOnly Property ErrorMessage() As String
    Get
      Return getHtmlError(mEx)
    End Get
  End Property

  Private Sub SendHtmlError()
    ' Any failure while building or sending, including building the HTML outside a request, is
    ' swallowed so the constructor does not throw from here.
    Try
      Dim mail As New MailMessage
      mail.From = mFromAddress
      mail.To = mEmailAddress
      mail.Subject = mSubject
      mail.Body = getHtmlError(mEx)
      mail.BodyFormat = MailFormat.Html
      ' SmtpMail.SmtpServer is a shared setting, so assigning it affects every later SmtpMail.Send
      ' in the application.
      If mServer.Length > 0 Then
        SmtpMail.SmtpServer = mServer
        SmtpMail.Send(mail)
      End If
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' The Do...Loop While renders the outer exception first and then one full block per inner
  ''' exception, each repeating all request tables; an exception with two nested inner exceptions
  ''' yields three copies of the query, form, cookie, session and server sections.
  ''' </summary>
  Private Shared Function getHtmlError(ByVal Ex As Exception) As String

    ' sError starts as Nothing; the VB &= operator treats Nothing as an empty string, so the first
    ' append works.
    Dim sError As String
    Dim kvItems As Collections.Specialized.NameValueCollection

    Do
      ' Basic Exception Information
      sError &= "<br><br><FONT face='Arial' size='5' color='red'>Error - " & _
            HttpUtility.HtmlEncode(Ex.Message) & "</FONT><BR><BR>"

      ' ******************
      ' Error Information
      ' ******************
      ' Place into NameValueCollection for easy display
      kvItems = New Collections.Specialized.NameValueCollection
      ' Every value goes through CrLfToBr, which HTML-encodes it and turns line breaks into <br>.
      kvItems.Add("Time", CrLfToBr(Now.ToString))
      kvItems.Add("Message", CrLfToBr(Ex.Message))
      ' Source can thorw exception
      Try
        ' The fallback records the getter's own message and stack, so the Source row is never left
        ' out.
        kvItems.Add("Source", CrLfToBr(Ex.Source))
      Catch ex1 As Exception
        kvItems.Add("Source", CrLfToBr(ex1.Message & vbCrLf & ex1.StackTrace))
      End Try

      kvItems.Add("TargetSite", CrLfToBr(Ex.TargetSite.ToString))
      kvItems.Add("StackTrace", CrLfToBr(Ex.StackTrace))
      ' Build HTML Table
      sError &= "<TABLE BORDER='0' WIDTH='100%' CELLPADDING='1' CELLSPACING='0'>" & _
       "<TR><TD bgcolor='black' COLSPAN='2'>" & _
       "<FONT face='Arial' color='white'><B> " & _
       "<!--HEADER--></B></FONT></TD></TR></TABLE>".Replace("<!--HEADER-->", _
           "Error Information")
      ' The header above works because .Replace binds only to the last literal, which alone holds
      ' the <!--HEADER--> marker; the same pattern builds each section header below.
      sError &= CollectionToHtmlTable(kvItems)

      ' *********************************
      ' QueryString Collection
      ' *********************************
      sError &= "<BR><BR>" & _
          "<TABLE BORDER='0' WIDTH='100%' CELLPADDING='1' CELLSPACING='0'>" & _
          "<TR><TD bgcolor='black' COLSPAN='2'>" & _
          "<FONT face='Arial' color='white'><B> " & _
          "<!--HEADER--></B></FONT></TD></TR></TABLE>".Replace("<!--HEADER-->", _
              "QueryString Collection")
      ' Output Collection of Items into NameValueCollection
      sError &= CollectionToHtmlTable(HtmlEncodeCollection(HttpContext.Current.Request.QueryString))

      ' *********************************
      ' Form Collection
      ' *********************************
      sError &= "<BR><BR>" & _
           "<TABLE BORDER='0' WIDTH='100%' CELLPADDING='1' CELLSPACING='0'>" & _
           "<TR><TD bgcolor='black' COLSPAN='2'>" & _
           "<FONT face='Arial' color='white'><B> " & _
           "<!--HEADER--></B></FONT></TD></TR></TABLE>".Replace("<!--HEADER-->", _
               "Form Collection")
      ' Output Collection of Items into NameValueCollection
      sError &= CollectionToHtmlTable(HtmlEncodeCollection(HttpContext.Current.Request.Form))

      ' *********************************
      ' Cookies Collection
      ' *********************************
      sError &= "<BR><BR>" & _
           "<TABLE BORDER='0' WIDTH='100%' CELLPADDING='1' CELLSPACING='0'>" & _
           "<TR><TD bgcolor='black' COLSPAN='2'>" & _
           "<FONT face='Arial' color='white'><B> " & _
           "<!--HEADER--></B></FONT></TD></TR></TABLE>".Replace("<!--HEADER-->", _
               "Cookies Collection")
      ' Output Collection of Items into NameValueCollection
      sError &= CollectionToHtmlTable(HttpContext.Current.Request.Cookies)

      ' *********************************
      ' Session Variables
      ' *********************************
      sError &= "<BR><BR>" & _
           "<TABLE BORDER='0' WIDTH='100%' CELLPADDING='1' CELLSPACING='0'>" & _
           "<TR><TD bgcolor='black' COLSPAN='2'>" & _
           "<FONT face='Arial' color='white'><B> " & _
           "<!--HEADER--></B></FONT></TD></TR></TABLE>".Replace("<!--HEADER-->", _
               "Session Variables")
      ' Session and cookies go to their own overloads, which encode while copying, so they skip
      ' HtmlEncodeCollection.
      sError &= CollectionToHtmlTable(HttpContext.Current.Session)

      ' *************************************************************
      ' Server Variables
      ' *************************************************************
      sError &= "<BR><BR>" & _
           "<TABLE BORDER='0' WIDTH='100%' CELLPADDING='1' CELLSPACING='0'>" & _
           "<TR><TD bgcolor='black' COLSPAN='2'>" & _
           "<FONT face='Arial' color='white'><B> " & _
           "<!--HEADER--></B></FONT></TD></TR></TABLE>".Replace("<!--HEADER-->", _
               "Server Variables")
      ' Output Collection of Items into NameValueCollection
      sError &= CollectionToHtmlTable(HtmlEncodeCollection(HttpContext.Current.Request.ServerVariables))
      ' Steps to the inner exception; the loop ends once the chain reaches Nothing.
      Ex = Ex.InnerException
    Loop While Not IsNothing(Ex)
    Return sError
  End Function

  ''' <summary>
  ''' Copies into a new collection rather than changing the request's own collection; positional
  ''' indexing returns a key's values joined by commas when it has several.
  ''' </summary>
  Private Shared Function HtmlEncodeCollection(ByVal collection As Collections.Specialized.NameValueCollection) As Collections.Specialized.NameValueCollection
    Dim encoded As New Collections.Specialized.NameValueCollection
    For i As Integer = 0 To collection.Count - 1
      encoded.Add(HttpUtility.HtmlEncode(collection.Keys(i)), HttpUtility.HtmlEncode(collection(i)))
    Next
    Return encoded
  End Function
  ''' <summary>
  ''' Renders a two-column Name/Value table; keys and values are inserted as given, so callers
  ''' encode them first.
  ''' </summary>
  Private Shared Function CollectionToHtmlTable(ByVal collection As Collections.Specialized.NameValueCollection) As String

    ' Write out header      
    Dim DebugHtml As String = "<TABLE width='100%'>"
    DebugHtml &= "  <TR bgcolor='#C0C0C0'>" & _
       "<TD valign='top'><FONT face='Arial' size='2'>" & _
       "<!--VALUE--></FONT></TD>".Replace("<!--VALUE-->", _
           " <B>Name</B>")
    DebugHtml &= "  " & _
       "<TD valign='top'><FONT face='Arial' size='2'>" & _
       "<!--VALUE--></FONT></TD>".Replace("<!--VALUE-->", _
           " <B>Value</B>") & "</TR>"

    ' Write out values
    Dim sColor As String
    Dim i As Integer

    ' Make sure there's at least one item
    If collection.Count = 0 Then
      ' A fresh collection replaces the empty one, leaving the caller's object unchanged, and its
      ' single N/A row marks the section as empty.
      collection = New Collections.Specialized.NameValueCollection
      collection.Add("N/A", "")
    End If

    ' Rows with missing or empty keys are skipped, but i still advances, so striping follows the
    ' index: with keys "a", "", "b", rows a and b are both white.
    For i = 0 To collection.Count - 1
      ' Make sure value is present
      If Not collection.Keys(i) Is Nothing AndAlso collection.Keys(i).Length > 0 Then
        If i Mod 2 = 0 Then
          sColor = "white"
        Else
          sColor = "#EEEEEE"
        End If
        DebugHtml &= "<TR valign='top' bgcolor='" & sColor & "'>"
        DebugHtml &= "<TD valign='top'><FONT face='Arial' size='2'>" & _
            "<!--VALUE--></FONT></TD>".Replace("<!--VALUE-->", collection.Keys(i))
        DebugHtml &= "<TD valign='top'><FONT face='Arial' size='2'>" & _
            "<!--VALUE--></FONT></TD>".Replace("<!--VALUE-->", collection(i)) & "</TR>"
      End If
    Next
    DebugHtml &= "</TABLE>"

    Return DebugHtml

  End Function

  ''' <summary>
  ''' Cookie names are enumerated as strings; a value that fails to read is shown as "Unknown Value"
  ''' instead of aborting the table.
  ''' </summary>
  Private Shared Function CollectionToHtmlTable(ByVal collection As HttpCookieCollection) As String
    ' Turns a Cookie collection into a NameValueCollection so
    ' that method can be reused for both collections.
    Dim s As String
    Dim kvCol As New Collections.Specialized.NameValueCollection
    For Each s In collection
      Try
        kvCol.Add(HttpUtility.HtmlEncode(s), HttpUtility.HtmlEncode(collection(s).Value))
      Catch ex As Exception
        kvCol.Add(HttpUtility.HtmlEncode(s), "Unknown Value")
      End Try
    Next
    ' Assigning to the function name sets the return value, handing the encoded copy to the
    ' NameValueCollection overload.
    CollectionToHtmlTable = CollectionToHtmlTable(kvCol)
  End Function

  Private Shared Function CollectionToHtmlTable(ByVal collection As Web.SessionState.HttpSessionState) As String
    ' Turns a Session collection into a NameValueCollection so
    ' that method can be reused for both collections.
    Dim s As String
    Dim kvCol As New Collections.Specialized.NameValueCollection
    For Each s In collection
      Try
        ' Session values are Objects converted to String for encoding; a value that cannot convert
        ' throws here and is shown as "Unknown Value".
        kvCol.Add(HttpUtility.HtmlEncode(s), HttpUtility.HtmlEncode(collection(s)))
      Catch ex As Exception
        kvCol.Add(HttpUtility.HtmlEncode(s), "Unknown Value")
      End Try
    Next
    CollectionToHtmlTable = CollectionToHtmlTable(kvCol)

  End Function

  ''' <summary>
  ''' Encodes before replacing, so the inserted &lt;br&gt; tags stay live: "a&lt;b" &amp; vbCrLf
  ''' &amp; "c" becomes "a&amp;lt;b&lt;br&gt;c"; an empty input returns an empty string.
  ''' </summary>
  Private Shared Function CrLfToBr(ByVal stringPayload As String) As String
    If stringPayload.Length > 0 Then
      CrLfToBr = Replace(HttpUtility.HtmlEncode(stringPayload), vbCrLf, "<br>")
    Else
      CrLfToBr = String.Empty
    End If
  End Function

End Class
End Namespace
