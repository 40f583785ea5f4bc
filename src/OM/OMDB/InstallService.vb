' Checks, before any repository opens, that the local database provider can be reached.
Imports System.Data.Common

Namespace Global.OM.OMDB.Provider

    Public Class InstallService

        ' Throws when the SQLite provider is missing, so the caller logs it before opening the files.
        Public Sub Initialize()
            DbProviderFactories.GetFactory(OM.OMDB.SqliteDb.ProviderName)
        End Sub

    End Class

End Namespace
