' Registry of the chat slash commands (key as typed, help text, handler, argument kinds) and the
' service that recognises and runs them from the chat send box. OM.ChatCommands is a module, so its
' types are reached both as OM.ChatCommands.X and, through Imports OM, as X.
Namespace Global.OM
    Partial Public Module ChatCommands
        Public Enum ChatCommandArgsType
            Bool
            User
            Text
            ' Free text as well (a message): it is typed like Text, with its name as the hint.
            [String] = Text
        End Enum

        ''' <summary>One argument of a command: a name shown as hint and its kind.</summary>
        Public Class ChatCommandArgs
            Public Property Name As String
            Public Property Type As ChatCommandArgsType
        End Class

        Public NotInheritable Class CommandFactory
            ''' <summary>Runs a command: chat key, message tokens (token 0 is the command) and the original text; False when not handled.</summary>
            Public Delegate Function ProcessChatCommandDeligate(chatKey As String, message As String(), orgMessage As String) As Boolean

            Friend Class Command
                Public Key As String
                Public Help As String
                Public ShowInHelp As Boolean
                Public Handler As ProcessChatCommandDeligate
                Public Args As ChatCommandArgs()
            End Class

            Private Shared ReadOnly _commands As New List(Of Command)

            Public Shared ReadOnly Property Count As Integer
                Get
                    SyncLock _commands
                        Return _commands.Count
                    End SyncLock
                End Get
            End Property

            ''' <summary>Registers a command; a command with the same key is replaced.</summary>
            Public Shared Sub Add(key As String, help As String, showInHelp As Boolean, handler As ProcessChatCommandDeligate, ParamArray args As ChatCommandArgs())
                SyncLock _commands
                    _commands.RemoveAll(Function(c) String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase))
                    _commands.Add(New Command With {.Key = key, .Help = help, .ShowInHelp = showInHelp, .Handler = handler, .Args = If(args, New ChatCommandArgs() {})})
                End SyncLock
            End Sub

            Public Shared Sub Remove(key As String)
                SyncLock _commands
                    _commands.RemoveAll(Function(c) String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase))
                End SyncLock
            End Sub

            Public Shared Sub Clear()
                SyncLock _commands
                    _commands.Clear()
                End SyncLock
            End Sub

            Friend Shared Function Find(key As String) As Command
                If String.IsNullOrEmpty(key) Then Return Nothing
                SyncLock _commands
                    Return _commands.FirstOrDefault(Function(c) String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase))
                End SyncLock
            End Function

            Friend Shared Function All() As List(Of Command)
                SyncLock _commands
                    Return New List(Of Command)(_commands)
                End SyncLock
            End Function
        End Class

        Public NotInheritable Class CommandService
            Private Const AT As String = "@"

            ' The command key of a text: "@" for a mention, else its first word ("/c bob" gives "/c").
            Private Shared Function CommandKey(text As String) As String
                If String.IsNullOrEmpty(text) Then Return String.Empty
                text = text.TrimStart()
                If text.StartsWith(AT) Then Return AT
                Dim i As Integer = text.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf})
                Return If(i < 0, text, text.Substring(0, i))
            End Function

            ''' <summary>True when the text starts a registered command (or is a mention); gives its key and argument kinds.</summary>
            Public Shared Function IsValidCmd(chatKey As String, text As String, isAtCommand As Boolean, ByRef commandName As String, ByRef args As ChatCommandArgs()) As Boolean
                Dim cmd As CommandFactory.Command = CommandFactory.Find(If(isAtCommand, AT, CommandKey(text)))
                If cmd Is Nothing Then Return False
                commandName = cmd.Key
                args = cmd.Args
                Return True
            End Function

            ''' <summary>Runs the command the text starts with; False when the text is no known command or the handler did not handle it.</summary>
            Public Shared Function ProcessChatCommand(chatKey As String, text As String) As Boolean
                Try
                    Dim cmd As CommandFactory.Command = CommandFactory.Find(CommandKey(text))
                    If cmd Is Nothing OrElse cmd.Handler Is Nothing Then Return False
                    Dim tokens As String() = Global.TortaTro.ChatCommandFunc.ConvertToArray(text.Trim())
                    If tokens Is Nothing OrElse tokens.Length = 0 Then Return False
                    Return cmd.Handler(chatKey, tokens, text)
                Catch ex As Exception
                    OM.Common.Func.LogData(ex)
                    Return False
                End Try
            End Function

            ''' <summary>HTML list of the commands marked for help, each "&lt;div&gt;help&lt;/div&gt;&lt;br /&gt;".</summary>
            Public Shared Function GetCommandsHelp() As Text.StringBuilder
                Dim sb As New Text.StringBuilder()
                For Each c As CommandFactory.Command In CommandFactory.All()
                    If c.ShowInHelp Then sb.AppendFormat("<div class='cmd_help'>{0}</div><br />", c.Help)
                Next
                Return sb
            End Function
        End Class
    End Module
End Namespace
