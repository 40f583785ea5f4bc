' Per-session host object that frmMain creates at start; it keeps no state of its own yet.
Public Class UserHost
End Class
