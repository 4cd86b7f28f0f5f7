Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports NUnit.Framework
Imports Framework.Business.Utility

<TestFixture>
Public Class ApplicationErrorHandlerTests

  ''' <summary>A POST with a query string, a form field and a cookie.</summary>
  Private Class PostRequest
    Inherits SimpleWorkerRequest
    ''' <summary>
    ''' The body is percent-encoded, so the comment field decodes to a word in double quotes. The
    ''' report test then expects that word with HTML-encoded quotes.
    ''' </summary>
    Private ReadOnly mBody As Byte() = Encoding.ASCII.GetBytes("comment=%22quoted%22")

    Public Sub New(ByVal writer As TextWriter)
      ' The query string gives the page, the id and an item value whose %26 decodes to an
      ' ampersand, which the report must show as x&amp;y.
      MyBase.New("order.aspx", "id=7&item=x%26y", writer)
    End Sub
    Public Overrides Function GetHttpVerbName() As String
      Return "POST"
    End Function
    ''' <summary>
    ''' Only the three headers a form post needs are supplied here, and every other header index
    ''' falls through to the base class. Content-Length must equal mBody's length so the runtime
    ''' reads the whole form body.
    ''' </summary>
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
      Select Case index
        Case HeaderContentType : Return "application/x-www-form-urlencoded"
        Case HeaderContentLength : Return mBody.Length.ToString()
        Case HeaderCookie : Return "theme=dark"
      End Select
      Return MyBase.GetKnownRequestHeader(index)
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
      Return mBody
    End Function
    ''' <summary>
    ''' Together with GetPreloadedEntityBody, this makes mBody the whole request body, so nothing
    ''' further is read from the worker request.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
      Return True
    End Function
  End Class

  <SetUp>
  Public Sub InARequestWithASession()
    ' The request takes the application's paths from these, as a web server sets them.
    AppDomain.CurrentDomain.SetData(".appVPath", "/")
    ' The temp folder serves as the physical application path because it always exists on the test
    ' machine.
    AppDomain.CurrentDomain.SetData(".appPath", Path.GetTempPath())
    ' The StringWriter takes any response output; no test reads it.
    Dim context As New HttpContext(New PostRequest(New StringWriter))
    Dim items As New SessionStateItemCollection
    items("user") = "Ann & Bob"
    ' Gives the context an in-process, cookie-based, writable session whose one item holds an
    ' ampersand, so the report's HTML encoding of session values can be checked.
    SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("s1", items,
      New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
    ' Setting Current is what lets code under test find this request and its session.
    HttpContext.Current = context
  End Sub

  <TearDown>
  Public Sub LeaveTheRequest()
    ' Clearing Current keeps the fake request from leaking into later tests on the same thread.
    HttpContext.Current = Nothing
  End Sub

  ''' <summary>
  ''' The exception is really thrown and caught so that it carries a stack trace and an
  ''' InnerException, as a real failure would. The report test expects both messages.
  ''' </summary>
  Private Shared Function Thrown() As Exception
    Try
      Try
        Throw New ArgumentException("Bad item")
      Catch inner As Exception
        Throw New InvalidOperationException("Order 7 failed", inner)
      End Try
    Catch ex As Exception
      Return ex
    End Try
  End Function

  <Test>
  Public Sub ReportHoldsTheErrorAndTheRequest()
    ' Only the report text is checked here, against the request and session built in
    ' InARequestWithASession.
    Dim report As String = New ApplicationErrorHandler(Thrown(), "ops@example.com", "app@example.com", "Error").ErrorMessage
    ' The outer and inner exceptions are both checked, each with the subject passed as the fourth
    ' argument in front of its message.
    StringAssert.Contains("Error - Order 7 failed", report)
    StringAssert.Contains("Error - Bad item", report)
    ' The surrounding > and < show that query, form, cookie and session values appear as element
    ' text, HTML-encoded.
    StringAssert.Contains(">x&amp;y<", report)
    StringAssert.Contains(">&quot;quoted&quot;<", report)
    StringAssert.Contains(">theme<", report)
    StringAssert.Contains(">dark<", report)
    StringAssert.Contains(">Ann &amp; Bob<", report)
  End Sub

  ''' <summary>The test command runs an SMTP server on localhost that files each message in SMTP_MAILDIR.</summary>
  <Test>
  Public Sub ReportIsMailedAsHtml()
    ' The test fails rather than skips when the variable is missing.
    Dim maildir As String = Environment.GetEnvironmentVariable("SMTP_MAILDIR")
    Assert.IsNotNull(maildir, "SMTP_MAILDIR names the mail server's Maildir")
    ' A fresh GUID in the subject picks this message out from any others already in the Maildir.
    Dim subject As String = "Error " & Guid.NewGuid().ToString("N")
    Dim handler As New ApplicationErrorHandler(Thrown(), "ops@example.com", "app@example.com", subject, "localhost")

    Dim mail As String = Nothing
    ' There is no waiting or retry, so the message must already be filed when the handler's
    ' constructor returns.
    For Each file As String In Directory.GetFiles(Path.Combine(maildir, "new"))
      ' If several files match, the last one read is kept.
      If System.IO.File.ReadAllText(file).Contains(subject) Then mail = System.IO.File.ReadAllText(file)
    Next
    Assert.IsNotNull(mail, "no mail arrived")
    StringAssert.Contains("X-RcptTo: ops@example.com", mail)
    StringAssert.Contains("Content-Type: text/html", mail)
    StringAssert.Contains("Order 7 failed", mail)
  End Sub

End Class
