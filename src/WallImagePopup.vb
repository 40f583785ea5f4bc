' Shows a popup window that pages through one or more images in its own browser control. On load
' it ensures the control has a document, injects a stylesheet and a script that defines
' imagePopupScript, and then attaches handlers. AssignImage hands that script a comma-separated
' list of image addresses and a start index. A right-click records the element under the pointer
' and opens a menu. Copy and Save resolve that element's image address, download it to a temp
' file, put it on the clipboard or save it as PNG, and always delete the temp file. Closing the
' window removes the handlers and disposes the browser and the form.
Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports OM.Common
Imports OM.Common.Func

Public Class WallImagePopup
    Inherits OM.Plugin.frmBorder
    ''' <summary>
    ''' Last right-clicked element, set by WebBrowser_MouseDown and read by GetImageSrc; it is
    ''' Nothing after any other mouse button.
    ''' </summary>
    Dim _activeElement As mshtml.IHTMLElement
    ''' <summary>
    ''' Must be set before AssignStyleSheet runs, because createStyleSheet is called on it.
    ''' </summary>
    Dim _htmlDocument As mshtml.IHTMLDocument2

    Private Sub WallImagePopup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The order matters: the document must exist before styles and script are injected, and
        ' AssignImage depends on the injected script.
        Me.BrowserControlDocumentWrite()
        Me.AssignStyleSheet(webImage)
        Me.AddHandlers()
    End Sub
    Private Sub BrowserControlDocumentWrite()
        Try
            ' The document text is written only when the control has no document; if the cast
            ' fails, _htmlDocument stays Nothing and AssignStyleSheet's call throws and is logged.
            If Me.webImage.Document Is Nothing Then
                Dim docText As String = Modcommon.GetBrowserDocumentText()
                Me.webImage.DocumentText = docText
                webImage.Document.Write(docText)
            End If
            _htmlDocument = TryCast(Me.webImage.Document.DomDocument, mshtml.IHTMLDocument2)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Example: images "a.png,b.png,c.png" with index 1 shows b.png with prev and next arrows; a
    ''' single address gets no arrows, and an address that contains a comma would be split.
    ''' </summary>
    Public Sub AssignImage(ByVal images As String, ByVal imgIndx As Short)
        Try
            ' If the script was not injected, InvokeScript fails and the error is only logged.
            Me.webImage.Document.InvokeScript("imagePopupScript", New String() {images, CStr(imgIndx)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WallImagePopup_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            Me.RemoveHandlers()
            webImage.Dispose(True)
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AssignStyleSheet(ByVal wBrowser As System.Windows.Forms.WebBrowser)
        Try
            Dim wbname = wBrowser.Name
            ' Inserts a new empty stylesheet at index 0 and fills it with the CSS from GetStyle.
            Dim htmlSS As Object = CType(_htmlDocument.createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            htmlSS.cssText = Me.GetStyle()
            ' Get head Tag from browser document
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            'Creating script in browser document
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")
            ' Once appended to head, the script defines imagePopupScript and the img variable as
            ' globals for AssignImage to call.
            CType(scriptEl.DomElement, mshtml.IHTMLScriptElement).text = Me.GetJS()
            'Appinding the script file in header tag of browser document
            head.AppendChild(scriptEl)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function GetStyle() As String
        ' Value returns the added CSS text unchanged. The CSS blocks text selection, centres the
        ' image with a -50% translate, caps it at the window size and pins the arrows to the side
        ' edges.
        Dim xStyle = New XElement(XName.[Get]("style", ""))
        xStyle.Add("
* {
-webkit-touch-callout: none;
-webkit-user-select: none;
-khtml-user-select: none;
-moz-user-select: none;
-ms-user-select: none;
user-select: none;
}
body{
overflow:hidden;
}
.prev, .next {
height: 45px;
*height: 55px;
position: absolute;
text-align: center;
top: 48%;
font-size: 100px;
line-height: 22px;
cursor: pointer;
border-radius: 50%;
width: 45px;
/*background: rgba(0,0,0,0.3);*/
color: #999999;
padding: 8px;
/*display:none;
*display:;*/
opacity: 0.4;
filter: alpha(opacity=40); /* For IE8 and earlier */
z-index:1000;
}
body:hover .prev, body:hover .next{
display:block;
}
.prev {
left: 0;
}
.next {
right: 0;
}
img {
max-width: 100%;
max-height: 100%;
position:absolute;
left:50%;
top:50%;
-ms-transform: translate(-50%, -50%); /* IE 9 */
-webkit-transform: translate(-50%, -50%); /* Safari */
transform: translate(-50%, -50%);
}
div {
width:100%;
height:100%;
display: block;
background-position: center center;
background-repeat: no-repeat;
background-size:cover;
}
")
        Return xStyle.Value
    End Function
    Private Function GetJS() As String
        Dim xJS = New XElement(XName.[Get]("html", ""))
        ' XCData keeps the script's quotes and angle brackets as literal text, and the doubled
        ' quotes in the VB literal become single quotes. The script wraps the index, so with three
        ' images "next" from index 2 goes to 0 and "prev" from 0 goes to 2.
        xJS.Add(New XCData("
var img;
var imagePopupScript = function (images, imgIndex) {
var imgArray = images.split("","");
var totImages = imgArray.length;
if (!imgArray || !imgArray.length) {
  return false;
}
imgIndex = imgIndex || 0;
img = document.createElement('img');
//img = document.createElement('div');
var assignImage = function () {
  if (imgIndex < 0) {
    imgIndex = imgArray.length - 1;
  }
  if (imgIndex == imgArray.length) {
    imgIndex = 0;
  }
  img.setAttribute('src', imgArray[imgIndex]);
  //img.style.backgroundImage = ""url('"" + imgArray[imgIndex] + ""')"";
};
if (totImages > 1){
  var prevFn = function () {
    imgIndex--; assignImage();
  };
  var nextFn = function () {
    imgIndex++; assignImage();
  };
  var prev = document.createElement('span');
  prev.innerHTML = '&#8249;';
  prev.className = 'prev';
  if (prev.addEventListener) {
    prev.addEventListener('click', prevFn);
  } else if (prev.attachEvent) {
    prev.attachEvent('onclick', prevFn);
  } else if (prev.onclick) {
    next.onclick = prevFn
  }
  var next = document.createElement('span');
  next.className = 'next';
  next.innerHTML = '&#8250;';
  if (next.addEventListener) {
    next.addEventListener('click', nextFn);
  } else if (next.attachEvent) {
    next.attachEvent('onclick', nextFn);
  } else if (next.onclick) {
    next.onclick = nextFn
  }
}
assignImage();
//      document.documentElement.appendChild(document.createElement('body'));
if (totImages > 1) { document.body.appendChild(prev); }
      
document.body.appendChild(img);
if (totImages > 1) { document.body.appendChild(next); }
};
//var resetSize = function () {
//  console.log('reseize' + window.innerWidth);
//  img.style.width = (window.innerWidth-50 ) + 'px';
//  img.style.height = (window.innerHeight-50) + 'px';
//}
//window.onload = resetSize;
//window.onresize = resetSize;
                           "))
        Return xJS.Value
    End Function
    ''' <summary>
    ''' In the mshtml event object, button value 2 is the right button; the menu opens at the
    ''' pointer's client coordinates within webImage.
    ''' </summary>
    Private Sub WebBrowser_MouseDown(pEvtObj As mshtml.IHTMLEventObj)
        Console.WriteLine("WebBrowser_MouseDown")
        Try
            _activeElement = Nothing
            If pEvtObj.button = 2 Then
                _activeElement = pEvtObj.srcElement
                mnuImage.Show(webImage, New Point(pEvtObj.clientX, pEvtObj.clientY))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCopyImage_Click(sender As Object, e As EventArgs) Handles mnuCopyImage.Click
        Try
            Dim imgPath = GetImageSrc()
            If String.IsNullOrEmpty(imgPath) Then Exit Sub

            ' The Finally deletes the downloaded temp file whether or not the clipboard copy
            ' succeeds.
            Dim tmpImage = DownloadImage(imgPath)
            Try
                Using img As Image = OM.Common.Modcommon.ImageFromFile(tmpImage)
                    Clipboard.SetImage(img)
                End Using
            Finally
                'delete temp file
                DeleteFile(tmpImage)
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuSaveImage_Click(sender As Object, e As EventArgs) Handles mnuSaveImage.Click
        Try
            Dim imgPath = GetImageSrc()
            If String.IsNullOrEmpty(imgPath) Then Exit Sub

            Dim tmpImage = DownloadImage(imgPath)
            Try
                'Set up the save image dialog

                saveImageDialog.Filter = "PNG Files|*.png"
                saveImageDialog.FilterIndex = 2
                saveImageDialog.DefaultExt = "*.png"
                saveImageDialog.RestoreDirectory = True
                ' Handle the file save
                If saveImageDialog.ShowDialog() = DialogResult.OK Then
                    Using bmp As Image = OM.Common.Modcommon.ImageFromFile(tmpImage)
                        ' The image is always re-encoded as PNG, so a JPEG source is converted
                        ' when saved.
                        bmp.Save(saveImageDialog.FileName, Imaging.ImageFormat.Png)
                    End Using
                End If
            Finally
                'delete temp file
                DeleteFile(tmpImage)
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An img yields its src, a div yields the background-image URL parsed from its outer HTML, and
    ''' any other tag yields an empty string. On an exception the function returns Nothing, which
    ''' both callers treat like empty.
    ''' </summary>
    Private Function GetImageSrc() As String
        Try
            Dim imagePath As String = String.Empty
            If _activeElement Is Nothing Then Return imagePath
            Dim tagName = _activeElement.tagName.ToLower()
            Select Case tagName
                Case "img"
                    imagePath = CStr(_activeElement.getAttribute("src", 0))
                Case "div"
                    imagePath = RegexHelper.GetBackgroundImageUrl(_activeElement.outerHTML)
            End Select
            Return imagePath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Function DownloadImage(ByVal srcPath As String) As String
        Try
            Dim resultFullpath As String
            ' The query and fragment are cut off so the file name and extension come from the path
            ' only.
            Dim namePath As String = srcPath.Split(New Char() {"?"c, "#"c})(0)
            ' Example: ".../cat.png?v=3" becomes "cat_<yyyyMMddHHmmss>.png" under
            ' TEMP_PATH\Received Files. The invariant culture keeps the stamp's digits fixed, and
            ' because the stamp counts whole seconds, two downloads of the same name within one
            ' second share a path, hence the delete that follows.
            resultFullpath = Path.Combine(Path.Combine(Modcommon.TEMP_PATH, "Received Files"), String.Format("{0}_{1}{2}", Path.GetFileNameWithoutExtension(namePath), Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture), Path.GetExtension(namePath)))
            Dim dl As New WebClient
            DeleteFile(resultFullpath)
            dl.DownloadFile(srcPath, resultFullpath)
            Return resultFullpath
        Catch ex As Exception
            ' After logging, the function returns Nothing.
            LogData(ex)
        End Try
    End Function
End Class
