' Stand-in for NHunspell and NHunspellExtender (not available here): spell checking handed on to the
' WeCantSpell.Hunspell package with a Hunspell dictionary (en_US.dic/.aff beside the program, else the system's);
' misspelt words in the text boxes are underlined in red while the program's spell check option is on.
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
    ''' <summary>The shared dictionary, the main form that holds the spell check option and the captions of the spelling menu.</summary>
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

        ''' <summary>The main form's spell check option (its GetSpellCheck); on when there is no main form that has one.</summary>
        Friend Function SpellCheckOn() As Boolean
            If MainForm Is Nothing Then Return True
            Try
                Return CBool(CallByName(MainForm, "GetSpellCheck", CallType.Method))
            Catch ex As MissingMemberException
                Return True
            End Try
        End Function

        Friend Function Caption(text As String) As String
            Try
                Return OM.Common.Modcommon.ChangeLanguageForText(text)
            Catch ex As Exception
                Return text
            End Try
        End Function
    End Module

    ''' <summary>
    ''' Spell checking for the text boxes of the form that holds the extender: misspelt words are
    ''' underlined in red while the spell check option is on; the shortcut key (F7), or the context menu while
    ''' SpellAsYouType is on, offers suggestions for the word at the caret. Every editable TextBoxBase is checked
    ''' unless SetSpellCheckEnabled(box, False).
    ''' </summary>
    <ProvideProperty("SpellCheckEnabled", GetType(TextBoxBase))>
    Public Class NHunspellTextBoxExtender
        Inherits Component
        Implements ISupportInitialize, IExtenderProvider

        Private Shared ReadOnly _hooked As New HashSet(Of TextBoxBase)
        Private ReadOnly _disabled As New HashSet(Of TextBoxBase)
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
            box.Invalidate()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>After the designer code: hooks the text boxes of the form that holds the extender once it is open and the program idle.</summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            AddHandler Application.Idle, AddressOf HookOwnerForm
        End Sub

        Private Sub HookOwnerForm(sender As Object, e As EventArgs)
            For Each f As Form In Application.OpenForms
                Dim owner As Form = FindOwner(f)
                If owner Is Nothing Then Continue For
                RemoveHandler Application.Idle, AddressOf HookOwnerForm
                HookAll(owner)
                Exit Sub
            Next
        End Sub

        ''' <summary>The form (the given one or one embedded in it) with a field that holds this extender.</summary>
        Private Function FindOwner(c As Control) As Form
            If TypeOf c Is Form Then
                Dim t As Type = c.GetType()
                Do While t IsNot GetType(Form)
                    For Each fi As Reflection.FieldInfo In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                        If fi.FieldType Is GetType(NHunspellTextBoxExtender) AndAlso fi.GetValue(c) Is Me Then Return CType(c, Form)
                    Next
                    t = t.BaseType
                Loop
            End If
            For Each child As Control In c.Controls
                Dim owner As Form = FindOwner(child)
                If owner IsNot Nothing Then Return owner
            Next
            Return Nothing
        End Function

        Private Sub HookAll(parent As Control)
            For Each c As Control In parent.Controls
                If TypeOf c Is TextBoxBase Then Hook(CType(c, TextBoxBase)) Else HookAll(c)
            Next
        End Sub

        ''' <summary>Each box is hooked by one extender only (the first that finds it).</summary>
        Private Sub Hook(box As TextBoxBase)
            Dim tb As TextBox = TryCast(box, TextBox)
            If tb IsNot Nothing AndAlso (tb.UseSystemPasswordChar OrElse tb.PasswordChar <> Nothing) Then Exit Sub
            SyncLock _hooked
                If Not _hooked.Add(box) Then Exit Sub
            End SyncLock
            AddHandler box.KeyDown, AddressOf Box_KeyDown
            AddHandler box.MouseUp, AddressOf Box_MouseUp
            AddHandler box.TextChanged, Sub() box.Invalidate()
            AddHandler box.Disposed, Sub()
                                         SyncLock _hooked
                                             _hooked.Remove(box)
                                         End SyncLock
                                     End Sub
            Dim details As OM.Plugin.Details = TryCast(box.FindForm(), OM.Plugin.Details)
            If details IsNot Nothing Then AddHandler details.OnDoggleSpellCheck, Sub() box.Invalidate()
            Dim marker As New MarkWindow(Me, box)
        End Sub

        Private Sub Box_KeyDown(sender As Object, e As KeyEventArgs)
            If CInt(e.KeyData) = CInt(ShortcutKey) Then
                e.Handled = ShowSuggestions(CType(sender, TextBoxBase))
            End If
        End Sub

        Private Sub Box_MouseUp(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Right AndAlso SpellAsYouType Then ShowSuggestions(CType(sender, TextBoxBase))
        End Sub

        Private Shared Function IsWordChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "'"c
        End Function

        ''' <summary>The word around the caret without its outer apostrophes.</summary>
        Private Shared Function WordAt(text As String, caret As Integer, ByRef start As Integer) As String
            start = Math.Min(caret, text.Length)
            Do While start > 0 AndAlso IsWordChar(text(start - 1))
                start -= 1
            Loop
            Dim finish As Integer = start
            Do While finish < text.Length AndAlso IsWordChar(text(finish))
                finish += 1
            Loop
            Do While start < finish AndAlso text(start) = "'"c
                start += 1
            Loop
            Return text.Substring(start, finish - start).TrimEnd("'"c)
        End Function

        ''' <summary>Words of two letters or more without digits that the dictionary lacks and the user has not ignored.</summary>
        Private Function IsMisspelt(word As String) As Boolean
            Return word.Length > 1 AndAlso Not word.Any(AddressOf Char.IsDigit) AndAlso Not _ignored.Contains(word) AndAlso Not ModuleCommon.Engine.Spell(word)
        End Function

        Private Function Checking(box As TextBoxBase) As Boolean
            Return ModuleCommon.Engine IsNot Nothing AndAlso GetSpellCheckEnabled(box) AndAlso Not box.ReadOnly AndAlso ModuleCommon.SpellCheckOn()
        End Function

        ''' <summary>Start and length of each misspelt word of the box; none while spell check is off for it.</summary>
        Public Function GetMisspeltWords(box As TextBoxBase) As List(Of KeyValuePair(Of Integer, Integer))
            Dim found As New List(Of KeyValuePair(Of Integer, Integer))
            If Not Checking(box) Then Return found
            Dim text As String = box.Text
            Dim i As Integer = 0
            Do While i < text.Length
                If IsWordChar(text(i)) Then
                    Dim start As Integer
                    Dim word As String = WordAt(text, i, start)
                    If IsMisspelt(word) Then found.Add(New KeyValuePair(Of Integer, Integer)(start, word.Length))
                    Do While i < text.Length AndAlso IsWordChar(text(i))
                        i += 1
                    Loop
                Else
                    i += 1
                End If
            Loop
            Return found
        End Function

        Private Function ShowSuggestions(box As TextBoxBase) As Boolean
            If Not Checking(box) Then Return False
            Dim start As Integer
            Dim word As String = WordAt(box.Text, box.SelectionStart, start)
            If Not IsMisspelt(word) Then Return False
            Dim menu As New ContextMenuStrip
            For Each s As String In ModuleCommon.Engine.Suggest(word).Take(8)
                Dim suggestion As String = s
                menu.Items.Add(suggestion, Nothing, Sub()
                                                        box.Select(start, word.Length)
                                                        box.SelectedText = suggestion
                                                    End Sub)
            Next
            If menu.Items.Count = 0 Then menu.Items.Add(ModuleCommon.Caption("No suggestions")).Enabled = False
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(ModuleCommon.Caption("Ignore"), Nothing, Sub()
                                                                         If MaintainUserChoice Then _ignored.Add(word)
                                                                         box.Invalidate()
                                                                     End Sub)
            menu.Show(box, box.GetPositionFromCharIndex(Math.Max(0, start)))
            Return True
        End Function

        ''' <summary>Listens to the box's paint messages and draws a red wavy line under each misspelt word.</summary>
        Private Class MarkWindow
            Inherits NativeWindow
            Private Const WM_PAINT As Integer = &HF
            Private ReadOnly _owner As NHunspellTextBoxExtender
            Private ReadOnly _box As TextBoxBase

            Public Sub New(owner As NHunspellTextBoxExtender, box As TextBoxBase)
                _owner = owner
                _box = box
                If box.IsHandleCreated Then AssignHandle(box.Handle)
                AddHandler box.HandleCreated, Sub() AssignHandle(box.Handle)
                AddHandler box.HandleDestroyed, Sub() ReleaseHandle()
            End Sub

            Protected Overrides Sub WndProc(ByRef m As Message)
                MyBase.WndProc(m)
                If m.Msg <> WM_PAINT Then Exit Sub
                Try
                    Dim words As List(Of KeyValuePair(Of Integer, Integer)) = _owner.GetMisspeltWords(_box)
                    If words.Count = 0 Then Exit Sub
                    Using g As Graphics = Graphics.FromHwnd(_box.Handle), pen As New Pen(Color.Red)
                        For Each w As KeyValuePair(Of Integer, Integer) In words
                            Dim p As Point = _box.GetPositionFromCharIndex(w.Key)
                            Dim width As Integer = TextRenderer.MeasureText(g, _box.Text.Substring(w.Key, w.Value), _box.Font, Size.Empty, TextFormatFlags.NoPadding).Width
                            Dim y As Integer = p.Y + _box.Font.Height - 2
                            Dim pts As New List(Of Point)
                            For x As Integer = p.X To p.X + width Step 2
                                pts.Add(New Point(x, If((x - p.X) Mod 4 = 0, y, y - 1)))
                            Next
                            If pts.Count > 1 Then g.DrawLines(pen, pts.ToArray())
                        Next
                    End Using
                Catch ex As Exception
                    OM.Common.Func.LogData(ex)
                End Try
            End Sub
        End Class
    End Class
End Namespace
