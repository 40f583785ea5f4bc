' Reads mail items and attachments dragged from a mail client: "FileGroupDescriptor(W)" gives the
' file names, "FileContents" the content of each file (taken item by item from the COM data object).
Imports System.IO
Imports System.Runtime.InteropServices
Imports ComTypes = System.Runtime.InteropServices.ComTypes

Namespace Global.OM.DragDrop
    ''' <summary>
    ''' Wraps a Windows Forms data object. GetData answers the two descriptor formats with file
    ''' names and FileContents with one stream per item; every other call goes to the wrapped
    ''' object.
    ''' </summary>
    Public Class OutlookDataObject
        Implements System.Windows.Forms.IDataObject

        Private ReadOnly _data As System.Windows.Forms.IDataObject
        ''' <summary>
        ''' Nothing when the wrapped object has no COM IDataObject; only FileContents needs it.
        ''' </summary>
        Private ReadOnly _com As ComTypes.IDataObject

        Public Sub New(data As System.Windows.Forms.IDataObject)
            _data = data
            _com = TryCast(data, ComTypes.IDataObject)
        End Sub

        Public Function GetData(format As String) As Object Implements System.Windows.Forms.IDataObject.GetData
            Select Case format
                Case "FileGroupDescriptor", "FileGroupDescriptorW"
                    ' The descriptor arrives as a MemoryStream of raw bytes; any other type gives
                    ' Nothing.
                    Dim ms = TryCast(_data.GetData(format), MemoryStream)
                    If ms Is Nothing Then Return Nothing
                    ' The W suffix selects the Unicode record layout.
                    Return ReadDescriptor(ms.ToArray(), format.EndsWith("W"))
                Case "FileContents"
                    ' The names only supply the item count, and stream i belongs to name i.
                    ' Unicode names are tried before ANSI.
                    Dim names = TryCast(GetData("FileGroupDescriptorW"), String())
                    If names Is Nothing Then names = TryCast(GetData("FileGroupDescriptor"), String())
                    If names Is Nothing Then Return Nothing
                    ' Zero names give an empty array (upper bound -1).
                    Dim streams(names.Length - 1) As MemoryStream
                    For i As Integer = 0 To names.Length - 1
                        ' Each item is a separate COM request, selected by its index.
                        streams(i) = GetContent(i)
                    Next
                    Return streams
            End Select
            ' Formats not handled above pass straight through.
            Return _data.GetData(format)
        End Function

        ' FILEGROUPDESCRIPTOR: item count, then one FILEDESCRIPTOR per item with its name at offset 72.
        Private Shared Function ReadDescriptor(b As Byte(), unicode As Boolean) As String()
            ' The first four bytes hold the item count.
            Dim count As Integer = BitConverter.ToInt32(b, 0)
            ' Record sizes of the wide and ANSI descriptors: both have 72 bytes before the name,
            ' then a 520- or 260-byte name field.
            Dim size As Integer = If(unicode, 592, 332)
            Dim names(count - 1) As String
            For i As Integer = 0 To count - 1
                ' Skips the count and the earlier records, so the second Unicode item's name
                ' starts at 4 + 592 + 72 = 668.
                Dim start As Integer = 4 + i * size + 72
                ' 520 bytes are 260 UTF-16 characters; the ANSI name uses the system default code
                ' page.
                Dim s As String = If(unicode, Text.Encoding.Unicode.GetString(b, start, 520), Text.Encoding.Default.GetString(b, start, 260))
                ' The name field is padded with nulls: the name is cut at the first one, or kept
                ' whole if there is none.
                names(i) = s.Substring(0, If(s.IndexOf(ChrW(0)) < 0, s.Length, s.IndexOf(ChrW(0))))
            Next
            Return names
        End Function

        ' The content of item index, asked of the COM data object as a stream or a global memory block.
        Private Function GetContent(index As Integer) As MemoryStream
            ' Without the COM interface no item content can be asked for, so FileContents fails
            ' here rather than returning Nothing.
            If _com Is Nothing Then Throw New NotSupportedException("FileContents needs a COM data object.")
            ' cfFormat is the registered FileContents clipboard format and lindex picks the item.
            ' Both media types are allowed, and the source chooses which one it returns.
            Dim fmt As New ComTypes.FORMATETC With {
                .cfFormat = CShort(System.Windows.Forms.DataFormats.GetFormat("FileContents").Id),
                .dwAspect = ComTypes.DVASPECT.DVASPECT_CONTENT, .lindex = index, .ptd = IntPtr.Zero,
                .tymed = ComTypes.TYMED.TYMED_ISTREAM Or ComTypes.TYMED.TYMED_HGLOBAL}
            Dim medium As ComTypes.STGMEDIUM
            ' Fills medium by reference; its tymed says which branch below reads it.
            _com.GetData(fmt, medium)
            Dim result As New MemoryStream()
            Try
                If medium.tymed = ComTypes.TYMED.TYMED_ISTREAM Then
                    Dim stream = CType(Marshal.GetObjectForIUnknown(medium.unionmember), ComTypes.IStream)
                    Dim stat As ComTypes.STATSTG
                    ' Stat gives the stream's size, which sizes the buffer that is read in one
                    ' call.
                    stream.Stat(stat, 0)
                    Dim buf(CInt(stat.cbSize) - 1) As Byte
                    stream.Read(buf, buf.Length, IntPtr.Zero)
                    result.Write(buf, 0, buf.Length)
                    ' Releases the runtime wrapper obtained from unionmember.
                    Marshal.ReleaseComObject(stream)
                ElseIf medium.tymed = ComTypes.TYMED.TYMED_HGLOBAL Then
                    ' Locking gives a pointer to the global block and GlobalSize gives its length
                    ' in bytes; the block is unlocked after copying.
                    Dim p As IntPtr = GlobalLock(medium.unionmember)
                    Dim buf(CInt(GlobalSize(medium.unionmember)) - 1) As Byte
                    Marshal.Copy(p, buf, 0, buf.Length)
                    GlobalUnlock(medium.unionmember)
                    result.Write(buf, 0, buf.Length)
                End If
            Finally
                ' In Finally, so the medium is freed even when copying throws.
                ReleaseStgMedium(medium)
            End Try
            ' Rewound so callers read from the start; a medium of any other type leaves the stream
            ' empty.
            result.Position = 0
            Return result
        End Function

        ''' <summary>
        ''' kernel32 and ole32 calls for the HGLOBAL branch and for releasing the medium.
        ''' </summary>
        <DllImport("kernel32.dll")> Private Shared Function GlobalLock(h As IntPtr) As IntPtr
        End Function
        <DllImport("kernel32.dll")> Private Shared Function GlobalUnlock(h As IntPtr) As Boolean
        End Function
        <DllImport("kernel32.dll")> Private Shared Function GlobalSize(h As IntPtr) As IntPtr
        End Function
        <DllImport("ole32.dll")> Private Shared Sub ReleaseStgMedium(ByRef medium As ComTypes.STGMEDIUM)
        End Sub

        ''' <summary>
        ''' autoConvert is ignored; this takes the same path as GetData(String).
        ''' </summary>
        Public Function GetData(format As String, autoConvert As Boolean) As Object Implements System.Windows.Forms.IDataObject.GetData
            Return GetData(format)
        End Function
        Public Function GetData(format As Type) As Object Implements System.Windows.Forms.IDataObject.GetData
            ' A Type is looked up by its full name, through the same Select.
            Return GetData(format.FullName)
        End Function
        Public Sub SetData(format As String, autoConvert As Boolean, data As Object) Implements System.Windows.Forms.IDataObject.SetData
            ' Writes and format queries go straight to the wrapped object, so GetDataPresent and
            ' GetFormats report the wrapped object's formats.
            _data.SetData(format, autoConvert, data)
        End Sub
        Public Sub SetData(format As String, data As Object) Implements System.Windows.Forms.IDataObject.SetData
            _data.SetData(format, data)
        End Sub
        Public Sub SetData(format As Type, data As Object) Implements System.Windows.Forms.IDataObject.SetData
            _data.SetData(format, data)
        End Sub
        Public Sub SetData(data As Object) Implements System.Windows.Forms.IDataObject.SetData
            _data.SetData(data)
        End Sub
        Public Function GetDataPresent(format As String, autoConvert As Boolean) As Boolean Implements System.Windows.Forms.IDataObject.GetDataPresent
            Return _data.GetDataPresent(format, autoConvert)
        End Function
        Public Function GetDataPresent(format As String) As Boolean Implements System.Windows.Forms.IDataObject.GetDataPresent
            Return _data.GetDataPresent(format)
        End Function
        Public Function GetDataPresent(format As Type) As Boolean Implements System.Windows.Forms.IDataObject.GetDataPresent
            Return _data.GetDataPresent(format)
        End Function
        Public Function GetFormats(autoConvert As Boolean) As String() Implements System.Windows.Forms.IDataObject.GetFormats
            Return _data.GetFormats(autoConvert)
        End Function
        Public Function GetFormats() As String() Implements System.Windows.Forms.IDataObject.GetFormats
            Return _data.GetFormats()
        End Function
    End Class
End Namespace
