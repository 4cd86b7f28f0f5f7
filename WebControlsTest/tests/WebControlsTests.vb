Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports NUnit.Framework

''' <summary>
''' Drives the served example (start.sh) as a browser does: a GET, then a POST back with the page's
''' hidden fields. Its address comes from WEBCONTROLS_URL; this folder's pages are served at /tests/.
''' </summary>
<TestFixture>
Public Class WebControlsTests

  ''' <summary>
  ''' The local address is used when WEBCONTROLS_URL is unset. It needs its trailing slash, because
  ''' resolving a relative path against a base Uri replaces the base's last segment.
  ''' </summary>
  Private Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("WEBCONTROLS_URL"), "http://127.0.0.1:8080/")

  ''' <summary>
  ''' Text decodes the body as UTF-8 whatever charset the response declares.
  ''' </summary>
  Private Class Reply
    Public Status As HttpStatusCode
    Public Headers As WebHeaderCollection
    Public Body As Byte()
    Public ReadOnly Property Text() As String
      Get
        Return Encoding.UTF8.GetString(Body)
      End Get
    End Property
  End Class

  Private Shared Function Send(ByVal path As String, Optional ByVal form As String = Nothing, Optional ByVal referer As String = Nothing) As Reply
    Dim request As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(BaseUrl), path)), HttpWebRequest)
    ' Redirects are returned rather than followed, so ButtonsRedirect can read the Location
    ' header.
    request.AllowAutoRedirect = False
    request.Referer = referer
    ' Callers pass form fields already URL-encoded. They are sent as ASCII in a urlencoded POST.
    If form IsNot Nothing Then
      Dim data As Byte() = Encoding.ASCII.GetBytes(form)
      request.Method = "POST"
      request.ContentType = "application/x-www-form-urlencoded"
      Using stream As Stream = request.GetRequestStream()
        stream.Write(data, 0, data.Length)
      End Using
    End If
    ' GetResponse throws WebException for a 4xx or 5xx status, so a Reply only ever holds a
    ' success or redirect response.
    Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), body As New MemoryStream
      response.GetResponseStream().CopyTo(body)
      Return New Reply With {.Status = response.StatusCode, .Headers = response.Headers, .Body = body.ToArray()}
    End Using
  End Function

  ''' <summary>Posts the page back with its hidden fields and the given ones, e.g. "TextBox1=30&amp;Button1=Set".</summary>
  Private Shared Function PostBack(ByVal path As String, ByVal page As Reply, ByVal fields As String) As Reply
    ' The given fields come first, and each hidden input is appended after them. Hidden values are
    ' HTML-decoded from the page and then percent-encoded, while their names are appended as they
    ' stand.
    Dim form As New StringBuilder(fields)
    ' Only matches inputs written with type, then name, then value, in that order.
    For Each hidden As Match In Regex.Matches(page.Text, "<input type=""hidden"" name=""([^""]+)""[^>]* value=""([^""]*)""")
      form.Append("&").Append(hidden.Groups(1).Value).Append("=").Append(Uri.EscapeDataString(WebUtility.HtmlDecode(hidden.Groups(2).Value)))
    Next
    Return Send(path, form.ToString())
  End Function

  Private Shared Function ImageSource(ByVal html As String, ByVal id As String) As String
    ' src must directly follow the id attribute. HtmlDecode turns &amp; in the image URL's query
    ' back into a separator.
    Return WebUtility.HtmlDecode(Regex.Match(html, "<img id=""" & id & """ src=""([^""]+)""").Groups(1).Value)
  End Function

  Private Shared Function ImageSize(ByVal html As String, ByVal id As String) As Size
    ' Checks the image is JPEG both by its Content-Type header and by its decoded format before
    ' returning its pixel size.
    Dim reply As Reply = Send(ImageSource(html, id))
    Assert.AreEqual("image/jpeg", reply.Headers("Content-Type"))
    Using img As Image = Image.FromStream(New MemoryStream(reply.Body))
      Assert.AreEqual(ImageFormat.Jpeg, img.RawFormat)
      Return img.Size
    End Using
  End Function

  <Test>
  Public Sub ProgressBarFollowsTextBox1InAScrollPanel()
    Dim page As Reply = Send("webform1.aspx")
    ' The scroll panel must render as a div styled overflow:auto.
    StringAssert.IsMatch("<div id=""ScrollPanel1""[^>]*style=""[^""]*overflow:auto", page.Text)
    StringAssert.Contains("alt=""Progress Bar @ 10%""", page.Text)

    ' Setting TextBox1 to 30 changes both the bar's alt text and the image it serves, which is 100
    ' by 10 pixels.
    Dim posted As Reply = PostBack("webform1.aspx", page, "TextBox1=30&Button1=Set")
    StringAssert.Contains("alt=""Progress Bar @ 30%""", posted.Text)
    Assert.AreEqual(New Size(100, 10), ImageSize(posted.Text, "ProgressBar1"))
    ' Empty text leaves the bar as it was.
    StringAssert.Contains("alt=""Progress Bar @ 30%""", PostBack("webform1.aspx", posted, "TextBox1=&Button1=Set").Text)

    ' Another user's bar leaves this user's image as it was.
    Dim source As String = ImageSource(posted.Text, "ProgressBar1")
    ' Captures this visitor's image bytes before the second post.
    Dim image As Byte() = Send(source).Body
    ' Reposts the first page's state with a different value. Send keeps no cookies, so this acts
    ' as a separate visitor.
    PostBack("webform1.aspx", page, "TextBox1=80&Button1=Set")
    ' Fetching the same URL again must give identical bytes.
    CollectionAssert.AreEqual(image, Send(source).Body)
  End Sub

  <Test>
  Public Sub FileHandlerServesTheEmailImageAndNothingForAnUnknownKey()
    ' The email masker's image is 200 by 20 pixels.
    Assert.AreEqual(New Size(200, 20), ImageSize(Send("webform1.aspx").Text, "EmailMasker1"))
    ' An unknown key gives status 200 with an empty body, not an error status, which Send would
    ' have thrown on.
    Dim unknown As Reply = Send("file.axd?key=PBarNoSuchBar")
    Assert.AreEqual(HttpStatusCode.OK, unknown.Status)
    Assert.AreEqual(0, unknown.Body.Length)
  End Sub

  <Test>
  Public Sub ButtonsRedirect()
    ' Button1 on webform2 answers with a redirect to webform1.
    Dim form2 As Reply = PostBack("webform2.aspx", Send("webform2.aspx"), "Button1=Go")
    StringAssert.EndsWith("/webform1.aspx", form2.Headers("Location"))

    ' The Referer is sent as an absolute URL because the back buttons redirect to the referring
    ' page.
    Dim referrer As String = New Uri(New Uri(BaseUrl), "webform2.aspx").ToString()
    Dim form1 As Reply = Send("webform1.aspx", referer:=referrer)
    ' Both posts reuse form1's hidden fields. GoBackButton1 adds QID=1 to the referrer, and
    ' GoBackButton2 returns it unchanged.
    StringAssert.EndsWith("/webform2.aspx?QID=1", PostBack("webform1.aspx", form1, "GoBackButton1=Back").Headers("Location"))
    StringAssert.EndsWith("/webform2.aspx", PostBack("webform1.aspx", form1, "GoBackButton2=Back").Headers("Location"))
    ' Set in markup, inside a naming container.
    Dim inPanel As Reply = Send("tests/controls.aspx", referer:=referrer)
    ' The field name carries the panel's prefix and a $ separator, as posted from inside a naming
    ' container. This button adds QID=2.
    StringAssert.EndsWith("/webform2.aspx?QID=2", PostBack("tests/controls.aspx", inPanel, "ExportPanel2$GoBackButton1=Back").Headers("Location"))
  End Sub

  <Test>
  Public Sub ExportPanelSendsItsChildrenAsAFileOrRendersAsAPanel()
    ' A plain GET makes this page send its panel as an Excel attachment whose body is exactly the
    ' panel's table wrapped in an empty HTML page.
    Dim excel As Reply = Send("tests/exportexcel.aspx")
    StringAssert.StartsWith("application/ms-excel", excel.Headers("Content-Type"))
    Assert.AreEqual("attachment;filename=report.xls", excel.Headers("Content-Disposition"))
    Assert.AreEqual("<html><head></head><body><table><tr><td>42</td></tr></table></body></html>", excel.Text)

    ' Here the same control renders as an ordinary div around its child.
    StringAssert.IsMatch("<div id=""ExportPanel1"">\s*<b>Child</b>\s*</div>", Send("tests/controls.aspx").Text)
  End Sub

  <Test>
  Public Sub ErrorCheckTextBoxKeepsAPostedValue()
    ' The posted value must come back in the input's value attribute.
    Dim posted As Reply = PostBack("tests/controls.aspx", Send("tests/controls.aspx"), "ErrorCheckTextBox1=kept&Button1=Post")
    StringAssert.Contains("value=""kept""", posted.Text)
    ' Posted again without the field, the value comes back from ViewState.
    StringAssert.Contains("value=""kept""", PostBack("tests/controls.aspx", posted, "Button1=Post").Text)
  End Sub

End Class
