' Stand-in for COM object creation (no COM here): CreateObject makes the class of this program whose ProgId attribute
' or full name is the requested name (e.g. Msxml2.DOMDocument); other names go to the run-time library's CreateObject.
Public Module InteropObjects
    Public Function CreateObject(progId As String, Optional serverName As String = "") As Object
        For Each t As Type In GetType(InteropObjects).Assembly.GetTypes()
            Dim attrs = t.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), False)
            If (attrs.Length > 0 AndAlso String.Equals(CType(attrs(0), System.Runtime.InteropServices.ProgIdAttribute).Value, progId, StringComparison.OrdinalIgnoreCase)) OrElse
               String.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase) Then
                Return Activator.CreateInstance(t)
            End If
        Next
        Return Interaction.CreateObject(progId, serverName)
    End Function
End Module
