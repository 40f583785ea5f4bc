' Stand-in for NHunspell and NHunspellExtender (not available here): spell checking handed on to the
' WeCantSpell.Hunspell package with a Hunspell dictionary (en_US.dic/.aff beside the program, else the system's).
Imports System.ComponentModel
Imports WeCantSpell.Hunspell

Namespace Global.NHunspell
    ''' <summary>A loaded Hunspell dictionary.</summary>
    Public Class Hunspell
        Private ReadOnly _words As WordList

        Public Sub New(affFile As String, dictFile As String)
            _words = WordList.CreateFromFiles(dictFile, affFile)
        End Sub

        Public Function Spell(word As String) As Boolean
            Return _words.Check(word)
        End Function

        Public Function Suggest(word As String) As List(Of String)
            Return _words.Suggest(word).ToList()
        End Function

        ''' <summary>The dictionary of the language (e.g. en_US) beside the program or in the system's hunspell folder; Nothing when none.</summary>
        Public Shared Function FindDictionary(Optional language As String = "en_US") As Hunspell
            For Each folder As String In {Application.StartupPath, "/usr/share/hunspell", "/usr/share/myspell/dicts"}
                Dim dic As String = IO.Path.Combine(folder, language & ".dic")
                Dim aff As String = IO.Path.Combine(folder, language & ".aff")
                If IO.File.Exists(dic) AndAlso IO.File.Exists(aff) Then Return New Hunspell(aff, dic)
            Next
            Return Nothing
        End Function
    End Class
End Namespace

Namespace Global.NHunspellExtender
    ''' <summary>The shared dictionary and the captions of the spelling menu.</summary>
    Public Module ModuleCommon
        Public Property Engine As NHunspell.Hunspell
        Public Property MainForm As Form
        Public Property Language As String = "English"

        Public Sub Init(main As Form)
            MainForm = main
            Try
                If Engine Is Nothing Then Engine = NHunspell.Hunspell.FindDictionary()
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        End Sub

        Public Sub AssingLanugageText(languageName As String)
            Language = languageName
        End Sub

        Friend Function Caption(text As String) As String
            Try
                Return OM.Common.Modcommon.ChangeLanguageForText(text)
            Catch ex As Exception
                Return text
            End Try
        End Function
    End Module

    ''' <summary>
    ''' Spell checking for the text boxes of a form: the shortcut key (F7) on a text box, or its context menu while
    ''' SpellAsYouType is on, offers suggestions for the misspelled word at the caret. Every TextBoxBase is checked
    ''' unless SetSpellCheckEnabled(box, False).
    ''' </summary>
    <ProvideProperty("SpellCheckEnabled", GetType(TextBoxBase))>
    Public Class NHunspellTextBoxExtender
        Inherits Component
        Implements ISupportInitialize, IExtenderProvider

        Private ReadOnly _disabled As New HashSet(Of TextBoxBase)
        Private ReadOnly _hooked As New HashSet(Of TextBoxBase)
        Private ReadOnly _ignored As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property MaintainUserChoice As Boolean = True
        Public Property ShortcutKey As Shortcut = Shortcut.F7
        Public Property SpellAsYouType As Boolean = True

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Function CanExtend(extendee As Object) As Boolean Implements IExtenderProvider.CanExtend
            Return TypeOf extendee Is TextBoxBase
        End Function

        Public Function GetSpellCheckEnabled(box As TextBoxBase) As Boolean
            Return Not _disabled.Contains(box)
        End Function

        Public Sub SetSpellCheckEnabled(box As TextBoxBase, enabled As Boolean)
            If enabled Then
                _disabled.Remove(box)
                Hook(box)
            Else
                _disabled.Add(box)
            End If
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>After the designer code: hooks the text boxes of the open forms (and of forms opened later).</summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            AddHandler Application.Idle, AddressOf HookOpenForms
        End Sub

        Private Sub HookOpenForms(sender As Object, e As EventArgs)
            RemoveHandler Application.Idle, AddressOf HookOpenForms
            For Each f As Form In Application.OpenForms
                HookAll(f)
            Next
        End Sub

        Private Sub HookAll(parent As Control)
            For Each c As Control In parent.Controls
                If TypeOf c Is TextBoxBase Then Hook(CType(c, TextBoxBase)) Else HookAll(c)
            Next
        End Sub

        Private Sub Hook(box As TextBoxBase)
            Dim tb As TextBox = TryCast(box, TextBox)
            If tb IsNot Nothing AndAlso (tb.UseSystemPasswordChar OrElse tb.PasswordChar <> Nothing) Then Exit Sub
            If Not _hooked.Add(box) Then Exit Sub
            AddHandler box.KeyDown, AddressOf Box_KeyDown
            AddHandler box.MouseUp, AddressOf Box_MouseUp
        End Sub

        Private Sub Box_KeyDown(sender As Object, e As KeyEventArgs)
            If CInt(e.KeyData) = CInt(ShortcutKey) Then
                e.Handled = ShowSuggestions(CType(sender, TextBoxBase))
            End If
        End Sub

        Private Sub Box_MouseUp(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Right AndAlso SpellAsYouType Then ShowSuggestions(CType(sender, TextBoxBase))
        End Sub

        ''' <summary>Word boundaries around the caret.</summary>
        Private Shared Function WordAt(text As String, caret As Integer, ByRef start As Integer) As String
            start = Math.Min(caret, text.Length)
            Do While start > 0 AndAlso Char.IsLetter(text(start - 1)) OrElse (start > 0 AndAlso text(start - 1) = "'"c)
                start -= 1
            Loop
            Dim finish As Integer = start
            Do While finish < text.Length AndAlso (Char.IsLetter(text(finish)) OrElse text(finish) = "'"c)
                finish += 1
            Loop
            Return text.Substring(start, finish - start).Trim("'"c)
        End Function

        Private Function ShowSuggestions(box As TextBoxBase) As Boolean
            Dim engine As NHunspell.Hunspell = ModuleCommon.Engine
            If engine Is Nothing OrElse Not GetSpellCheckEnabled(box) Then Return False
            Dim start As Integer
            Dim word As String = WordAt(box.Text, box.SelectionStart, start)
            If word.Length = 0 OrElse _ignored.Contains(word) OrElse engine.Spell(word) Then Return False
            Dim menu As New ContextMenuStrip
            For Each s As String In engine.Suggest(word).Take(8)
                Dim suggestion As String = s
                menu.Items.Add(suggestion, Nothing, Sub()
                                                        box.Select(start, word.Length)
                                                        box.SelectedText = suggestion
                                                    End Sub)
            Next
            If menu.Items.Count = 0 Then menu.Items.Add(ModuleCommon.Caption("No suggestions")).Enabled = False
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(ModuleCommon.Caption("Ignore"), Nothing, Sub() If MaintainUserChoice Then _ignored.Add(word))
            menu.Show(box, box.GetPositionFromCharIndex(Math.Max(0, start)))
            Return True
        End Function
    End Class
End Namespace
