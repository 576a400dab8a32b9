' Reads and writes a line-based settings file of "name = value" entries, grouped under "//group"
' header lines, with '#' starting comments. Init loads the file once into two dictionaries:
' _dataDict maps each lowercased parameter name to its lowercased value, its group and its raw
' line, and _commentsDict maps each group to its full-line comments. SetValue and SetComment
' change those dictionaries in memory, GetValue and TryGet read them, and nothing reaches disk
' until Save rebuilds the whole file from them. FastTryGet ignores the dictionaries and scans the
' file text on each call. Option Compare Text makes =, <> and InStr here case-insensitive, but
' dictionary keys stay case-sensitive, which is why keys are lowercased before lookup.
Option Compare Text

Public Class ExternalFileIO
    Private _fileName, _groupName, _paramName As String
    ''' <summary>
    ''' '#' marks a comment; text after it on a value line stays in that value's raw line and is
    ''' read back as the entry's comment.
    ''' </summary>
    Private _commentDelim As Char = "#"
    ''' <summary>
    ''' "//" starts a group header; the group name runs to the first _groupEndDelim (a space) on the
    ''' line, or to the end of the line if there is none.
    ''' </summary>
    Private _groupDelim As String = "//"
    Private _groupEndDelim As Char = " "
    ''' <summary>
    ''' Code page 1252 is used for the reads in Init and FastTryGet and for the writer in Save, so
    ''' bytes map to the same characters both ways.
    ''' </summary>
    Private _sysEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
    Private _groupHasEmptyLine As Boolean = True
    ''' <summary>
    ''' The two spacing switches only shape lines built for new parameters in SetValueString;
    ''' _endValueWithSemiColon also adds a trailing ';' there and makes GetValues treat ';' as a
    ''' separator.
    ''' </summary>
    Private _useSpaceBeforeEquals As Boolean = True
    Private _useSpaceAfterEquals As Boolean = True
    Private _endValueWithSemiColon As Boolean = False
    ''' <summary>
    ''' When set, WriteToFile returns before opening the file, so Save changes nothing on disk.
    ''' </summary>
    Private _dataIsInReadOnlyMode As Boolean = False
    ''' <summary>
    ''' Adds a CRLF before each "//group" header that Save writes, leaving a blank line between
    ''' groups.
    ''' </summary>
    Private _writeLFBeforeSection As Boolean = True
    ''' <summary>
    ''' Pads value lines inside commented groups so their '#' comments line up in one column.
    ''' </summary>
    Private _extendLineToMax As Boolean = True

    Private _fileExists As Boolean = False
    ''' <summary>
    ''' Becomes True only after a full load completes; exposed as Loaded.
    ''' </summary>
    Private _dataRead As Boolean = False

    Private _loadErrs As New List(Of String)
    ''' <summary>
    ''' Key: lowercased parameter name. Item1: lowercased value, Item2: group name, Item3: the full
    ''' line exactly as Save will write it, including any inline comment.
    ''' </summary>
    Private _dataDict As New Dictionary(Of String, Tuple(Of String, String, String))
    ''' <summary>
    ''' Group name to the whole comment lines under it, in file order; lines before any header go to
    ''' "Head".
    ''' </summary>
    Private _commentsDict As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Leaves FileName unset; assign FileName before calling Open or Save.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal FileName As String)
        Init(FileName, False)
    End Sub

    Public Sub New(ByVal FileName As String, ByVal FileAccessAsReadOnly As Boolean)
        Init(FileName, FileAccessAsReadOnly)
    End Sub

    ''' <summary>
    ''' CreateEmptyFile skips loading, so the instance starts empty; no file is created until Save
    ''' writes one.
    ''' </summary>
    Public Sub New(ByVal FileName As String, ByVal FileAccessAsReadOnly As Boolean, ByVal CreateEmptyFile As Boolean)
        Init(FileName, FileAccessAsReadOnly, Not CreateEmptyFile)
    End Sub

    ''' <summary>
    ''' Resets all parsed state first, so calling it again discards unsaved SetValue and SetComment
    ''' changes. Loading makes two passes over the same line list, comments first and then values,
    ''' and each pass tracks the current group on its own.
    ''' </summary>
    Private Sub Init(ByVal FileName As String, ByVal FileAccessAsReadOnly As Boolean, Optional ByVal LoadData As Boolean = True)
        _fileName = FileName
        _dataIsInReadOnlyMode = FileAccessAsReadOnly

        _loadErrs = New List(Of String)
        _dataDict = New Dictionary(Of String, Tuple(Of String, String, String))
        _commentsDict = New Dictionary(Of String, List(Of String))
        _dataRead = False

        If Not LoadData Then Return

        ' Files that are missing or shorter than 10 bytes get a load issue and leave Loaded False.
        If FileIsValid() = False Then
            _loadErrs.Add(AppLang.Trans("Invalid File Name or Path"))
            Return
        End If

        Dim FileString As String = ReadAllData()
        Dim FileContents As List(Of String) = ConvertFileToList(FileString)
        FileString = Nothing

        GetCommentSections(FileContents)
        GetValues(FileContents)
        _dataRead = True

        FileContents = Nothing
        ' The text and line list are released and a collection is forced so the file's memory is
        ' freed right after parsing.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Re-reads FileName from disk using the current read-only setting; any in-memory edits are
    ''' lost.
    ''' </summary>
    Public Sub Open()
        Init(_fileName, _dataIsInReadOnlyMode, True)
    End Sub

    ''' <summary>
    ''' Reads the file on every call, bypassing loaded and unsaved data and groups. It takes the
    ''' first place the name appears anywhere in the text, even inside a longer name or a comment,
    ''' then the text after the next '=' up to the line feed, cut at '#', with every space and CR
    ''' removed: "Pump Name = Big Pump # main" gives "BigPump". The value keeps its case. Any error,
    ''' such as a missing file or no '=' after the match, jumps to the handler and returns False.
    ''' </summary>
    Public Function FastTryGet(ByVal Parameter As String, ByRef Value As String) As Boolean
        On Error GoTo ErrorHandler
        Dim fileString As String = My.Computer.FileSystem.ReadAllText(_fileName, _sysEncoding)

        Dim Param As String = Parameter.ToLower
        ' Lowercasing the name does not affect this search, because CompareMethod.Text already
        ' ignores case.
        Dim ParamIdx As Long = InStr(fileString, Param, CompareMethod.Text)
        If ParamIdx = 0 Then Return False

        Dim ValueIdx As Long = InStr(ParamIdx, fileString, "=", CompareMethod.Text)
        Dim NewLineIdx As Long = InStr(ValueIdx, fileString, vbLf, CompareMethod.Text)
        If NewLineIdx > 0 Then
            Value = Mid(fileString, ValueIdx + 1, NewLineIdx - ValueIdx - 1).Split(_commentDelim)(0).Replace(" ", "").Replace(vbCr, "")
        Else
            Value = Mid(fileString, ValueIdx + 1).Split(_commentDelim)(0).Replace(" ", "")
        End If
        Return True
ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' Same search as the string overload, but over a lowercased copy of the file and ending in
    ''' Boolean.TryParse; it returns True only when a value parses, and leaves Value unchanged
    ''' otherwise.
    ''' </summary>
    Public Function FastTryGet(ByVal Parameter As String, ByRef Value As Boolean) As Boolean
        On Error GoTo ErrorHandler
        Dim fileStringLow As String = My.Computer.FileSystem.ReadAllText(_fileName, _sysEncoding).ToLower

        Dim Param As String = Parameter.ToLower
        Dim ParamIdx As Long = InStr(fileStringLow, Param, CompareMethod.Text)
        If ParamIdx = 0 Then Return False

        Dim ValueIdx As Long = InStr(ParamIdx, fileStringLow, "=", CompareMethod.Text)
        Dim NewLineIdx As Long = InStr(ValueIdx, fileStringLow, vbLf, CompareMethod.Text)
        Dim Str As String
        If NewLineIdx > 0 Then
            Str = Mid(fileStringLow, ValueIdx + 1, NewLineIdx - ValueIdx).Split(_commentDelim)(0).Replace(" ", "")
        Else
            Str = Mid(fileStringLow, ValueIdx + 1).Split(_commentDelim)(0).Replace(" ", "")
        End If

        Dim b As Boolean
        If Boolean.TryParse(Str, b) Then
            Value = b
            Return True
        Else
            Return False
        End If
ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' Append True adds a full rebuilt copy of every section to the end of the existing file
    ''' instead of merging; False overwrites it. The Boolean result of WriteToFile, including a
    ''' read-only refusal, is discarded here.
    ''' </summary>
    Public Sub Save(Optional ByVal Append As Boolean = False)
        WriteToFile(Append)
    End Sub

    Public Property FileName As String
        Get
            FileName = _fileName
        End Get
        Set(value As String)
            _fileName = value
        End Set
    End Property

    ''' <summary>
    ''' The directory of FileName with a trailing backslash added.
    ''' </summary>
    Public ReadOnly Property FilePath As String
        Get
            Return My.Computer.FileSystem.GetFileInfo(_fileName).DirectoryName + "\"
        End Get
    End Property

    Public ReadOnly Property Extension As String
        Get
            Return My.Computer.FileSystem.GetFileInfo(_fileName).Extension
        End Get
    End Property

    Public ReadOnly Property Loaded As Boolean
        Get
            Return _dataRead
        End Get
    End Property

    ''' <summary>
    ''' Holds both parse errors from loading and exception messages from failed saves; Init clears
    ''' it.
    ''' </summary>
    Public ReadOnly Property LoadIssues As List(Of String)
        Get
            Return _loadErrs
        End Get
    End Property

    Public Property FileIsReadOnly As Boolean
        Get
            Return _dataIsInReadOnlyMode
        End Get
        Set(value As Boolean)
            _dataIsInReadOnlyMode = value
        End Set
    End Property

    ''' <summary>
    ''' Only the String overload takes a comment; the numeric overloads convert with ToString in the
    ''' current culture, and TryGet parses with the same culture rules.
    ''' </summary>
    Public Sub SetValue(ByVal ParameterName As String, ByVal Value As String, Optional ByVal GroupName As String = "misc", Optional ByVal Comment As String = Nothing)
        SetValueString(ParameterName, Value, GroupName, Comment)
    End Sub

    Public Sub SetValue(ByVal ParameterName As String, ByVal Value As Single, Optional ByVal GroupName As String = "misc")
        SetValueString(ParameterName, Value.ToString, GroupName)
    End Sub

    Public Sub SetValue(ByVal ParameterName As String, ByVal Value As Double, Optional ByVal GroupName As String = "misc")
        SetValueString(ParameterName, Value.ToString, GroupName)
    End Sub

    Public Sub SetValue(ByVal ParameterName As String, ByVal Value As Integer, Optional ByVal GroupName As String = "misc")
        SetValueString(ParameterName, Value.ToString, GroupName)
    End Sub

    ''' <summary>
    ''' Writes "True" or "False" into the line; the stored lookup value is lowercased like every
    ''' other value.
    ''' </summary>
    Public Sub SetValue(ByVal ParameterName As String, ByVal Value As Boolean, Optional ByVal GroupName As String = "misc")
        If Value = True Then
            SetValueString(ParameterName, "True", GroupName)
        Else
            SetValueString(ParameterName, "False", GroupName)
        End If
    End Sub

    ''' <summary>
    ''' For an existing parameter, swaps only the value inside its original line, keeping its name,
    ''' spacing and group, so GroupName is ignored. For a new one, builds the line from the spacing
    ''' and semicolon switches and stores GroupName as passed, not lowercased, while loaded group
    ''' names are lowercase and Save matches groups by exact key.
    ''' </summary>
    Private Sub SetValueString(ByVal ParameterName As String, ByVal Value As String, Optional ByVal GroupName As String = "misc", Optional ByVal Comment As String = Nothing)
        Dim paramLow As String = ParameterName.ToLower
        If _dataDict.ContainsKey(paramLow) Then
            Dim oLine As String = _dataDict(paramLow).Item1
            Dim nLine As String = _dataDict(paramLow).Item3

            ' Finds the old value after the '='; Text comparison lets the lowercased stored value
            ' match the line's original casing. Example: "Speed = 12 #fast" with stored "12" has
            ' '=' at 7 and the value at 9, so setting 20 gives "Speed = " + "20" + " #fast".
            Dim idx As Integer = InStr(InStr(nLine, "=") + 1, nLine, oLine, CompareMethod.Text)
            Dim oLen As Integer = Len(oLine)
            If Comment Is Nothing Then
                nLine = Mid(nLine, 1, Math.Max(idx - 1, 0)) + Value + Mid(nLine, idx + oLen)
            Else
                ' Passing a comment drops everything after the old value, including any ';' and
                ' the previous comment, and appends '#' plus the new text.
                nLine = Mid(nLine, 1, Math.Max(idx - 1, 0)) + Value + _commentDelim + Comment
            End If

            ' Tuples are immutable, so the entry is replaced with the lowercased new value, the
            ' old group and the rebuilt line.
            Dim upQuant As New Tuple(Of String, String, String)(Value.ToLower, _dataDict(paramLow).Item2, nLine)
            _dataDict(paramLow) = upQuant
        Else
            Dim valueLow As String = Value.ToLower
            Dim groupLow As String = GroupName
            Dim newLine As String
            Dim spBefEquals As String = If(_useSpaceBeforeEquals, " ", "")
            Dim spAftEquals As String = If(_useSpaceAfterEquals, " ", "")
            Dim semiColAft As String = If(_endValueWithSemiColon, ";", "")

            newLine = ParameterName + spBefEquals + "=" + spAftEquals + Value + semiColAft
            If Comment Is Nothing Then
            Else
                newLine += _commentDelim + Comment
            End If
            Dim newQuant As New Tuple(Of String, String, String)(valueLow, groupLow, newLine)

            _dataDict.Add(paramLow, newQuant)
        End If
    End Sub

    ''' <summary>
    ''' Append True adds one line to the group's list; False replaces the whole list with this line.
    ''' Save writes these lines verbatim, so they load back as comments only if they start with '#'.
    ''' Without RetainCase the name is lowercased, while Save looks up the "Head" group by that
    ''' exact key.
    ''' </summary>
    Public Sub SetComment(ByVal GroupName As String, ByVal Value As String, ByVal Append As Boolean, Optional ByVal RetainCase As Boolean = False)
        Dim group As String = If(RetainCase = True, GroupName, GroupName.ToLower)

        If Append Then
            If _commentsDict.ContainsKey(group) Then
                _commentsDict(group).Add(Value)
            Else
                Dim newList As New List(Of String)
                newList.Add(Value)
                _commentsDict.Add(group, newList)
            End If
        Else
            Dim newList As New List(Of String)
            newList.Add(Value)
            If _commentsDict.ContainsKey(group) Then
                _commentsDict(group) = newList
            Else
                _commentsDict.Add(group, newList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the lowercased value, or Nothing when the name is absent.
    ''' </summary>
    Public Function GetValue(ByVal ParameterName As String) As String
        Dim paramLow As String = ParameterName.ToLower
        If _dataDict.ContainsKey(paramLow) Then
            Return _dataDict(paramLow).Item1
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' GroupName is assigned only when the parameter exists.
    ''' </summary>
    Public Function GetValue(ByVal ParameterName As String, ByRef GroupName As String) As String
        Dim paramLow As String = ParameterName.ToLower
        If _dataDict.ContainsKey(paramLow) Then
            GroupName = _dataDict(paramLow).Item2
            Return _dataDict(paramLow).Item1
        End If
        Return Nothing
    End Function

    Public Function GetValue(ByVal ParameterName As String, ByRef GroupName As String, ByRef Comment As String) As String
        Dim paramLow As String = ParameterName.ToLower
        If _dataDict.ContainsKey(paramLow) Then
            GroupName = _dataDict(paramLow).Item2
            ' The comment is everything after the first '#' in the stored line, leading spaces
            ' included, or "" when there is none.
            Dim idx As Integer = InStr(_dataDict(paramLow).Item3, _commentDelim, CompareMethod.Text)
            If idx > 0 Then
                Comment = Mid(_dataDict(paramLow).Item3, idx + 1)
            Else
                Comment = ""
            End If
            Return _dataDict(paramLow).Item1
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' ReturnType is a sample whose runtime type picks the parse: False for Boolean, 0 for Int32,
    ''' 0L for Int64, 0.0 for Double or 0.0F for Single; it must not be Nothing. A failed parse
    ''' returns Nothing, except for Boolean, which returns False; any other type returns Nothing.
    ''' </summary>
    Public Function GetValue(ByVal ParameterName As String, ByRef GroupName As String, ByRef Comment As String, ByVal ReturnType As Object) As Object
        Dim paramLow As String = ParameterName.ToLower
        If _dataDict.ContainsKey(paramLow) Then
            GroupName = _dataDict(paramLow).Item2
            Dim idx As Integer = InStr(_dataDict(paramLow).Item3, _commentDelim, CompareMethod.Text)
            If idx > 0 Then
                Comment = Mid(_dataDict(paramLow).Item3, idx + 1)
            Else
                Comment = ""
            End If

            Select Case Type.GetTypeCode(ReturnType.GetType)
                Case TypeCode.Boolean
                    Dim b As Boolean = False
                    If Boolean.TryParse(_dataDict(paramLow).Item1, b) Then
                        Return b
                    Else
                        Return False
                    End If
                Case TypeCode.Double
                    Dim d As Double
                    If Double.TryParse(_dataDict(paramLow).Item1, d) Then
                        Return d
                    Else
                        Return Nothing
                    End If
                Case TypeCode.Single
                    Dim s As Single
                    If Single.TryParse(_dataDict(paramLow).Item1, s) Then
                        Return s
                    Else
                        Return Nothing
                    End If
                Case TypeCode.Int32
                    Dim i As Integer
                    If Integer.TryParse(_dataDict(paramLow).Item1, i) Then
                        Return i
                    Else
                        Return Nothing
                    End If
                Case TypeCode.Int64
                    Dim l As Long
                    If Long.TryParse(_dataDict(paramLow).Item1, l) Then
                        Return l
                    Else
                        Return Nothing
                    End If
                Case Else
                    Return Nothing
            End Select
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Accepts "true" or "t" in any case. The parameter must exist: a missing one makes GetValue
    ''' return Nothing, and ToLower then throws.
    ''' </summary>
    Public Function IsTrue(ByVal ParameterName As String) As Boolean
        Dim value As String = GetValue(ParameterName)
        If value.ToLower = "true" OrElse value.ToLower = "t" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Case-insensitive equality between the stored value and ComparisonValue; the same
    ''' missing-parameter rule applies.
    ''' </summary>
    Public Function IsTrue(ByVal ParameterName As String, ByVal ComparisonValue As String) As Boolean
        If GetValue(ParameterName).ToLower = ComparisonValue.ToLower Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Unlike GetValue, this reports absence through the return value; Value is untouched on
    ''' failure, so callers can preload a default.
    ''' </summary>
    Public Function TryGet(ByVal ParameterName As String, ByRef Value As String) As Boolean
        Dim paramLow As String = ParameterName.ToLower
        Dim data As Tuple(Of String, String, String) = Nothing

        If _dataDict.TryGetValue(paramLow, data) Then
            Value = data.Item1
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The numeric overloads return False both for a missing name and for a value that does not
    ''' parse, leaving Value unchanged.
    ''' </summary>
    Public Function TryGet(ByVal ParameterName As String, ByRef Value As Integer) As Boolean
        Dim paramLow As String = ParameterName.ToLower
        Dim data As Tuple(Of String, String, String) = Nothing

        If _dataDict.TryGetValue(paramLow, data) Then
            Dim i As Integer
            If Integer.TryParse(data.Item1, i) Then
                Value = i
                Return True
            End If
        End If
        Return False
    End Function

    Public Function TryGet(ByVal ParameterName As String, ByRef Value As Single) As Boolean
        Dim paramLow As String = ParameterName.ToLower
        Dim data As Tuple(Of String, String, String) = Nothing

        If _dataDict.TryGetValue(paramLow, data) Then
            Dim i As Single
            If Single.TryParse(data.Item1, i) Then
                Value = i
                Return True
            End If
        End If
        Return False
    End Function

    Public Function TryGet(ByVal ParameterName As String, ByRef Value As Double) As Boolean
        Dim paramLow As String = ParameterName.ToLower
        Dim data As Tuple(Of String, String, String) = Nothing

        If _dataDict.TryGetValue(paramLow, data) Then
            Dim i As Double
            If Double.TryParse(data.Item1, i) Then
                Value = i
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts only true or false, not "t", so this is stricter than IsTrue.
    ''' </summary>
    Public Function TryGet(ByVal ParameterName As String, ByRef Value As Boolean) As Boolean
        Dim paramLow As String = ParameterName.ToLower
        Dim data As Tuple(Of String, String, String) = Nothing

        If _dataDict.TryGetValue(paramLow, data) Then
            Dim i As Boolean
            If Boolean.TryParse(data.Item1, i) Then
                Value = i
                Return True
            End If
        End If
        Return False
    End Function

#Region "Loading"
    ''' <summary>
    ''' Requires the file to exist and hold at least 10 bytes.
    ''' </summary>
    Private Function FileIsValid() As Boolean
        If My.Computer.FileSystem.FileExists(_fileName) Then
            If My.Computer.FileSystem.GetFileInfo(_fileName).Length < 10 Then
                Return False
            End If
            Return True
        End If
        Return False
    End Function

    Private Function ReadAllData() As String
        Return My.Computer.FileSystem.ReadAllText(_fileName, _sysEncoding)
    End Function

    Private Function ConvertFileToList(ByVal FileString As String) As List(Of String)
        ' Splitting on LF, CR and CRLF with empty entries removed drops blank lines, so line
        ' numbers in load issues are zero-based indexes among non-blank lines.
        Dim fileArray As String() = FileString.Split(New String() {ControlChars.Lf, ControlChars.Cr, ControlChars.CrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim fileList As New List(Of String)(fileArray)
        Return fileList
    End Function

    ''' <summary>
    ''' A "//" counts as a header only if it comes before any '=' and before any '#'; other '#'
    ''' lines are candidate comments for the current group.
    ''' </summary>
    Private Sub GetCommentSections(ByVal FileContents As List(Of String))
        Dim CurrentSection As String = "Head"
        For i As Integer = 0 To FileContents.Count - 1
            Try
                Dim sectionSignalLoc As Integer = InStr(FileContents(i), _groupDelim, CompareMethod.Text)
                Dim commentLoc As Integer = InStr(FileContents(i), _commentDelim, CompareMethod.Text)

                If sectionSignalLoc > 0 AndAlso (InStr(FileContents(i), "=") = 0 OrElse sectionSignalLoc < InStr(FileContents(i), "=")) Then
                    'Group Start
                    If sectionSignalLoc < commentLoc OrElse commentLoc = 0 Then
                        Dim groupEndLoc As Integer = InStr(FileContents(i), _groupEndDelim, CompareMethod.Text)
                        Dim delimLen As Integer = Len(_groupDelim)
                        If groupEndLoc > 0 Then
                            ' Example: in "//Motor settings", "//" is at 1 and the first space at
                            ' 8, so Mid takes 5 characters from position 3, giving "Motor", which
                            ' is then lowercased to "motor".
                            CurrentSection = (Mid(FileContents(i), sectionSignalLoc + delimLen, groupEndLoc - sectionSignalLoc - delimLen)).ToLower.Replace(" ", "")
                        Else
                            CurrentSection = (Mid(FileContents(i), sectionSignalLoc + delimLen)).ToLower.Replace(" ", "")
                        End If
                    End If
                ElseIf commentLoc > 0 Then
                    'Comment
                    Dim line As String = FileContents(i).Replace(" ", "")
                    ' Only lines whose first non-space character is '#' are stored; inline
                    ' comments after values stay in the value's raw line.
                    If _commentDelim = CChar(Mid(line, 1, 1)) Then
                        If _commentsDict.ContainsKey(CurrentSection) Then
                            _commentsDict(CurrentSection).Add(FileContents(i))
                        Else
                            Dim newlist As New List(Of String)
                            newlist.Add(FileContents(i))
                            _commentsDict.Add(CurrentSection, newlist)
                        End If
                    End If
                End If
            Catch ex As Exception
                _loadErrs.Add(ex.Message + " @ Line " + CStr(i))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Uses the same group tracking as GetCommentSections, so each value gets the same group its
    ''' comments did.
    ''' </summary>
    Private Sub GetValues(ByVal FileContents As List(Of String))
        Dim CurrentSection As String = "Head"
        For i As Integer = 0 To FileContents.Count - 1
            Try
                Dim valueSignalLoc As Integer = InStr(FileContents(i), "=", CompareMethod.Text)
                Dim sectionSignalLoc As Integer = InStr(FileContents(i), _groupDelim, CompareMethod.Text)

                If valueSignalLoc = 0 AndAlso sectionSignalLoc = 0 Then Continue For

                Dim commentLoc As Integer = InStr(FileContents(i), _commentDelim, CompareMethod.Text)

                If sectionSignalLoc > 0 AndAlso (valueSignalLoc = 0 OrElse sectionSignalLoc < valueSignalLoc) Then
                    'Group Start
                    If sectionSignalLoc < commentLoc OrElse commentLoc = 0 Then
                        Dim groupEndLoc As Integer = InStr(FileContents(i), _groupEndDelim, CompareMethod.Text)
                        Dim delimLen As Integer = Len(_groupDelim)
                        If groupEndLoc > 0 Then
                            CurrentSection = (Mid(FileContents(i), sectionSignalLoc + delimLen, groupEndLoc - sectionSignalLoc - delimLen)).ToLower.Replace(" ", "")
                        Else
                            CurrentSection = (Mid(FileContents(i), sectionSignalLoc + delimLen)).ToLower.Replace(" ", "")
                        End If
                    End If
                ElseIf (commentLoc > valueSignalLoc) OrElse (commentLoc = 0 AndAlso valueSignalLoc > 0) Then
                    'Value
                    Dim parts As String()
                    If _endValueWithSemiColon Then
                        ' Example: "Speed = 12 # fast" splits into "Speed ", " 12 ", " fast",
                        ' giving name "speed" and value "12". A second '=' cuts the value short,
                        ' and a line with nothing after '=' has no parts(1); that exception is
                        ' caught and logged as a load issue.
                        parts = FileContents(i).Split({"="c, ";"c, _commentDelim}, StringSplitOptions.RemoveEmptyEntries)
                    Else
                        parts = FileContents(i).Split({"="c, _commentDelim}, StringSplitOptions.RemoveEmptyEntries)
                    End If
                    If parts.Length = 0 Then Continue For
                    Dim Param As String = parts(0).ToLower
                    Dim Val As String = parts(1).ToLower

                    ' Only one leading and one trailing space are removed from each part, so extra
                    ' padding stays in the key or value.
                    If Mid(Param, 1, 1) = " " Then Param = Mid(Param, 2)
                    If Mid(Param, Param.Length, 1) = " " Then Param = Mid(Param, 1, Param.Length - 1)
                    If Mid(Val, 1, 1) = " " Then Val = Mid(Val, 2)
                    If Mid(Val, Val.Length, 1) = " " Then Val = Mid(Val, 1, Val.Length - 1)

                    Dim Value As New Tuple(Of String, String, String)(Val, CurrentSection, FileContents(i))
                    ' A repeated name overwrites the earlier entry, so the last occurrence wins,
                    ' group included.
                    If _dataDict.ContainsKey(Param) Then
                        _dataDict(Param) = Value
                    Else
                        _dataDict.Add(Param, Value)
                    End If
                Else
                    If commentLoc <= 0 Then
                        If Len(FileContents(i).Replace(" ", "")) > 0 Then
                            _loadErrs.Add("Unknown input @ Line " + CStr(i))
                        End If
                    End If
                End If
            Catch ex As Exception
                _loadErrs.Add(ex.Message + " @ Line " + CStr(i))
            End Try
        Next
    End Sub
#End Region

#Region "Writing"
    ''' <summary>
    ''' Rebuilds the file from the dictionaries in this order: "Head" comments, then each commented
    ''' group other than misc with its header, comments and values, then values from groups with no
    ''' comment entry, then the misc header if misc comments exist, then misc values. Returns False
    ''' when read-only or when writing throws.
    ''' </summary>
    Private Function WriteToFile(ByVal Append As Boolean) As Boolean
        If _dataIsInReadOnlyMode Then Return False

        ' The writer is opened outside the Try, so a failure to open the file goes to the caller
        ' instead of into LoadIssues.
        Dim writer As New IO.StreamWriter(_fileName, Append, _sysEncoding)
        Dim success As Boolean = False
        Try
            Dim headTitle As String = "Head"
            Dim miscTitle As String = "misc"
            Dim lfSpace As String = If(_writeLFBeforeSection, vbCrLf, "")

            'Write Head Comments if available
            If _commentsDict.ContainsKey(headTitle) Then
                Dim head As List(Of String) = _commentsDict(headTitle)
                For i As Integer = 0 To head.Count - 1
                    writer.WriteLine(head(i))
                Next
            End If

            'group data
            Dim groupedDict As New Dictionary(Of String, List(Of String))
            ' Groups raw lines by their Item2 group, in dictionary order within each group.
            For Each param As KeyValuePair(Of String, Tuple(Of String, String, String)) In _dataDict
                Dim paraSection As String = param.Value.Item2
                Dim paraValue As String = param.Value.Item3

                If groupedDict.ContainsKey(paraSection) Then
                    groupedDict(paraSection).Add(paraValue)
                Else
                    Dim newList As New List(Of String)
                    newList.Add(paraValue)
                    groupedDict.Add(paraSection, newList)
                End If
            Next

            'Write out, grouped together
            Dim writtenSection As New Dictionary(Of String, Byte)
            ' Only groups that own comments get a "//name" header and an aligned block; the header
            ' is rebuilt from the key, so a group loaded as "motor" is written lowercase.
            For Each comm As KeyValuePair(Of String, List(Of String)) In _commentsDict
                If comm.Key <> headTitle AndAlso comm.Key <> miscTitle Then
                    writer.WriteLine(lfSpace + "//" + comm.Key)
                    Dim clist As List(Of String) = comm.Value
                    For i As Integer = 0 To clist.Count - 1
                        writer.WriteLine(clist(i))
                    Next

                    'Align values
                    Dim maxValuLocate As Integer
                    ' Pads each line containing '#' so the comments start one column past the
                    ' largest '#' position found. Example for the first group written: '#' at 6
                    ' and 11 gives column 12, so the first line gets 6 spaces and the second 1.
                    ' Only the grouped lists change, not _dataDict.
                    If _extendLineToMax Then
                        If groupedDict.ContainsKey(comm.Key) Then
                            Dim vlist As List(Of String) = groupedDict(comm.Key)
                            For i As Integer = 0 To vlist.Count - 1
                                Dim locate As Integer = InStr(vlist(i), _commentDelim, CompareMethod.Text)
                                If locate > maxValuLocate Then maxValuLocate = locate
                            Next
                            maxValuLocate += 1

                            For i As Integer = 0 To vlist.Count - 1
                                Dim line As String = vlist(i)
                                Dim locate As Integer = InStr(line, _commentDelim, CompareMethod.Text)
                                If (locate > 0) Then
                                    line = Mid(line, 1, locate - 1) + Space(maxValuLocate - locate) + Mid(line, locate)
                                End If
                                vlist(i) = line
                            Next
                        End If
                    End If

                    If groupedDict.ContainsKey(comm.Key) Then
                        Dim vlist As List(Of String) = groupedDict(comm.Key)
                        For i As Integer = 0 To vlist.Count - 1
                            writer.WriteLine(vlist(i))
                        Next
                    End If

                    ' Records groups already written so the next loop does not write their values
                    ' again.
                    writtenSection.Add(comm.Key, CType(1, Byte))
                End If
            Next

            'Write out data in unrecorded sections
            For Each param As KeyValuePair(Of String, Tuple(Of String, String, String)) In _dataDict
                ' Values of groups with no comment entry are written with no header line of their
                ' own, so on reload they fall under whichever header comes before them.
                If writtenSection.ContainsKey(param.Value.Item2) = False Then
                    If param.Key <> headTitle AndAlso param.Value.Item2 <> miscTitle Then
                        writer.WriteLine(param.Value.Item3)
                    End If
                End If
            Next

            'Write Misc comment and data if available
            If _commentsDict.ContainsKey(miscTitle) Then
                ' The misc header appears only when misc has comments; misc values below are
                ' written either way.
                writer.WriteLine(lfSpace + "//" + miscTitle)
                Dim miscComments As List(Of String) = _commentsDict(miscTitle)
                For i As Integer = 0 To miscComments.Count - 1
                    writer.WriteLine(miscComments(i))
                Next
            End If

            If groupedDict.ContainsKey(miscTitle) Then
                Dim miscV As List(Of String) = groupedDict(miscTitle)
                For i As Integer = 0 To miscV.Count - 1
                    writer.WriteLine(miscV(i))
                Next
            End If

            success = True
        Catch ex As Exception
            _loadErrs.Add(ex.Message)
        End Try

        ' Closing flushes buffered output, and it runs after both success and caught failures.
        writer.Close()
        Return success
    End Function
#End Region

End Class
