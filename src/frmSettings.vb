Imports OM.User
Imports OM.RD
Imports System.ComponentModel
Imports OM.Common.Language

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Public rather than Friend, so this label can be reached from outside the assembly, not just
    ''' from within it.
    ''' </summary>
    Public flag As System.Windows.Forms.Label

#Region "Fields"

    ''' <summary>
    ''' Dim at class level makes a field Private, yet every other part of this partial class can
    ''' read and write it, so changing a field's meaning here affects code in those parts too.
    ''' </summary>
    Dim _selectedLabel As Label
    Dim _animatedPanel As Panel

    ''' <summary>
    ''' Nothing until assigned, so reading a member through it before then throws
    ''' NullReferenceException.
    ''' </summary>
    Dim _currentUser As UserInfo
    Dim _rd As RemoteDesktop
    ' The voice test's own instance, and the one that lists the devices, so that neither the video
    ' test nor a device refresh replaces the instance of a running test.
    Dim _voiceTestRd As RemoteDesktop
    Dim _deviceListRd As RemoteDesktop
    Dim _chooseTheme As ChooseTheme

#End Region

End Class
