Option Compare Text
Imports System.IO

Public Module modCmdMacro
    Public Class Macro
        'A macro file is a file containig commands used as an external set of commands to run from 1 location from within the program.

        Private _macroName As String
        Private _isFail As Boolean = False
        Public ReadOnly Property FailedToLoad() As Boolean
            Get
                Return _isFail
            End Get
        End Property

        ''' <summary>
        ''' If loading fails the assignment in New is skipped, so Commands stays an empty list
        ''' rather than Nothing.
        ''' </summary>
        Public Commands As New List(Of MacroCommand)

        Public Sub New(ByVal FileName As String)
            Dim rawInstructions As New List(Of String)
            Try
                Using objReader As New StreamReader(FileName)
                Dim currentLine As String
                ' The body runs before EndOfStream is checked. An empty file makes ReadLine return
                ' Nothing, the Split throws, and the catch marks the macro as failed.
                Do
                    currentLine = objReader.ReadLine
                    Dim aCL As String() = currentLine.TrimStart.Split(New Char() {"'", "#"}, StringSplitOptions.RemoveEmptyEntries)
                    ' AndAlso binds tighter than OrElse, so a line is kept when splitting on ' and
                    ' # leaves more than one piece, or when it holds neither ' nor # and does not
                    ' start with /. A line that is only a comment gives one piece and is dropped. A
                    ' line like load "a.stl" 'note gives two pieces and is kept whole, note
                    ' included. A line starting with / is also dropped.
                    If aCL.Length > 1 OrElse InStr(currentLine, "'") <= 0 AndAlso Not currentLine.TrimStart.StartsWith("/") AndAlso InStr(currentLine, "#") <= 0 Then
                        ' Lines holding only spaces are skipped. Other whitespace, such as tabs,
                        ' is not removed by this check.
                        If Len(currentLine.Replace(" ", "")) <> 0 Then rawInstructions.Add(currentLine)
                    End If
                Loop Until objReader.EndOfStream
                objReader.Close()
                End Using

                Commands = ConvertToCommands(rawInstructions)

                _isFail = False

            Catch ex As Exception
                'in case file does not exist, is empty or something stupid like that
                _isFail = True
            End Try


        End Sub

        ''' <summary>
        ''' Commands that are not valid are dropped without notice, so the result can hold fewer
        ''' entries than there are input lines.
        ''' </summary>
        Private Function ConvertToCommands(ByVal lines As List(Of String)) As List(Of MacroCommand)
            Dim ReturnList As New List(Of MacroCommand)
            Try
                Dim i As Integer
                For i = 0 To lines.Count - 1
                    Dim a As New MacroCommand(lines.Item(i))
                    If a.isValid Then ReturnList.Add(a)
                Next i
            Catch ex As Exception

            End Try

            Return ReturnList
        End Function
    End Class


    Public Class MacroCommand
        'command types:
        'load - load mesh or update meshes
        'append - add mesh to list
        'loadsave - pair save and load routine. used to run a set of commands on each file with the same save group ID.
        'saveseparate - save separate files
        'save - saves files

        'savemessages - save the messages log to file
        'clearerrors - clear the error log

        'iferror_savemsg - if messages contain an error then save messages to file
        'ifnoterr_savemsg - if messages do NOT contain an error the save messages to file
        'ifnoterr_clearmsg - if messages do NOT contain erd then clear messages

        'clearmsg - clear messaegs
        'savemsg - save messages to file with given filename

        'combine - combine meshes
        'round - round to nearest tolerance
        'units - change point units from interger to decimal or vice-versa
        'nogui - no copy to clipboard routine
        'exit - exit current session

        'Macro commands have the following basic structure:
        '[command]("[filename (optional)]")[parameters]

        Sub New(ByVal CallingString As String)
            Try
                ' Validity starts True and only the branches that check their argument clear it. A
                ' command word that matches no branch stays valid, with type and file left
                ' Nothing.
                _isvalid = True
                asCommand(CallingString)
            Catch ex As Exception
                _isvalid = False
            End Try
        End Sub

        ''' <summary>
        ''' The command word is the first piece before a space, an open bracket or a quote, so
        ''' load"a.stl" and load ("a.stl") both give "load".
        ''' </summary>
        Private Sub asCommand(ByVal CallingString As String)
            'rudimentary downsampling string into the parts.
            Dim cmd As String = CallingString.Split(New Char() {" ", "(", ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)(0).ToLower          'command

            ' Option Compare Text makes these comparisons case-insensitive as well, on top of
            ' ToLower.
            If cmd = "load" Then
                ' Splitting on quotes puts the text between the first pair at index 1, so load
                ' "C:\m.stl" 'x gives file "C:\m.stl" and anything after the closing quote is
                ' ignored. Empty quotes are removed by RemoveEmptyEntries and leave the command
                ' invalid.
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                ' Load and append share type "load", so only bool tells them apart: False for
                ' load, True for append.
                type = "load"
                file = aCS(1)                                                                                          'file location
                bool = False                                                                                                                   'wooo position specific!!!!
            ElseIf cmd = "append" Then
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "load"
                file = aCS(1)                                                                                            'file location
                bool = True

            ElseIf cmd = "loadsave" Then
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "loadsave"
                file = aCS(1)                                                                                        'save file location
                bool = False

            ElseIf cmd = "saveseparate" Then

                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                ' Saveseparate and save share type "save", so only bool tells them apart: True for
                ' saveseparate.
                type = "save"
                file = aCS(1)                                                                                        'save file location
                bool = True                                                                                                                      '----new method for save

            ElseIf cmd = "save" Then
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "save"
                file = aCS(1)                                                                                        'save file location
                bool = False
            ElseIf cmd = "savemessages" Then
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "msg"
                file = aCS(1)                                                                                        'save file location
                bool = False
            ElseIf cmd = "clearerrors" Then
                type = "clrerr"
                file = ""
                bool = False

            ElseIf cmd = "iferror_savemsg" Then
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "ifemsg"
                file = aCS(1)
                bool = False

            ElseIf cmd = "ifnoterr_savemsg" Then
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "ifnemsg"
                file = aCS(1)                                                                                            'if there, save msg to this file with path
                bool = False

            ElseIf cmd = "ifnoterr_clearmsg" Then
                type = "ifneclr"
                file = ""
                bool = False


            ElseIf cmd = "clearmsg" Then
                type = "clr"
                file = ""
                bool = False
            ElseIf cmd = "savemsg" Then                                              'this command is intended to save the current session notes to the current 
                ' Unlike savemessages, a missing file name keeps this command valid. File becomes
                ' "-1" and bool False marks that no name was given.
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    bool = False
                    file = "-1"
                Else
                    bool = True
                    file = aCS(1)
                End If
                type = "smsg"

            ElseIf cmd = "combine" Then
                ' Combine and round split on spaces and brackets, not quotes, so combine(3) gives
                ' file "3". Without an argument, combine stays valid with file "-1" and bool
                ' False.
                Dim aCS() As String = CallingString.Split(New Char() {" ", "(", ")"}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    bool = False
                    file = "-1"
                Else
                    bool = True
                    file = aCS(1)
                End If
                type = "comb"
            ElseIf cmd = "round" Then
                Dim aCS() As String = CallingString.Split(New Char() {" ", "(", ")"}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 2 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "round"
                file = aCS(1)                                                                            'tolerance sent as the file value. confusing, yes.

            ElseIf cmd = "units" Then
                Dim aCS() As String = CallingString.Split(New Char() {ControlChars.Quote, " ", "(", ")"}, StringSplitOptions.RemoveEmptyEntries)
                If aCS.Length < 3 Then
                    _isvalid = False
                    Exit Sub
                End If
                type = "units"
                ' Both parameters are required and are joined with a comma, so units(a b) gives
                ' file "a,b".
                file = aCS(1) & "," & aCS(2)                                                                 'unit parameters sent as the file value.

            ElseIf cmd = "nogui" Then
                type = "nogui"
                file = ""
                bool = True

            ElseIf cmd = "exit" Then
                type = "exit"
                file = ""
                bool = True
            End If

        End Sub

        ''' <summary>
        ''' type holds the internal code set above, not the command word. file carries a path or,
        ''' for round, combine and units, the parameter text. bool is the per-command flag.
        ''' </summary>
        Public [type] As String
        Public file As String
        Public [bool] As Boolean
        Private _isvalid As Boolean = False                         'if it sucsessfully split the instruction
        Public ReadOnly Property isValid As Boolean
            Get
                Return _isvalid
            End Get
        End Property

    End Class

   
End Module
