' Hosts a window where the user writes a macro function named myMacro in VB Script or JavaScript
' and runs it over a vertex array through the MSScriptControl ScriptControl. Choosing a language
' in the combo box rewraps the editor text in that language's template. Running creates a script
' control and exposes the vertex array, a location-to-index dictionary and three helper objects to
' the script, then calls myMacro. Calls on the helpers raise events, which the form forwards as
' public Macro_ events for the host. Scaling instead changes the vertices in place and raises
' Macro_UpdateVertices. Option Compare Text makes the string comparisons below case-insensitive.
Option Compare Text

Imports System.Windows.Media.Media3D

Partial Public Class windowScripting

    ''' <summary>
    ''' Vertex array the macro works on; the Integer values in _vertDict are indices into it.
    ''' </summary>
    Private _verts() As Vertex
    Private _vertDict As Dictionary(Of Point3D, Integer)
    ''' <summary>
    ''' Assigning here rebuilds _vertDict, so set a new array through this property rather than the
    ''' field. The array reference itself is kept, so ScaleVertices changes the caller's vertices.
    ''' </summary>
    Property MacroVertices() As Vertex()
        Set(ByVal Value() As Vertex)
            _verts = Value
            _vertDict = GenerateVertDictionary()
        End Set
        Get
            Return _verts
        End Get
    End Property

    Public Sub New()

        InitializeComponent()

        InitUI()

    End Sub

    Private Sub InitUI()

        DefComboLanguages()

        ' Index 0 is the VB Script item, and selecting it fires PlaceFunctionBasic, which fills
        ' the editor with the VB template. DefComboLanguages must run first so that the item
        ' exists.
        cboLanguage.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Handler for each language item's Selected event. It removes the other language's template
    ''' lines and this language's header from the editor text, then wraps what is left in this
    ''' language's template. Example: with an empty editor and VB Script, newCode stays vbCrLf,
    ''' which gives the header, a blank line, Return True and End Function.
    ''' </summary>
    Private Sub PlaceFunctionBasic(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim Result As System.Windows.Controls.ComboBoxItem = TryCast(sender, System.Windows.Controls.ComboBoxItem)
        Dim scriptType As String = ""
        ' A sender that is not a ComboBoxItem leaves scriptType empty, so no Case matches and the
        ' editor is left unchanged.
        If Result IsNot Nothing Then scriptType = Result.Tag.ToString
        Dim i As Integer
        Dim vb() As String = {"Private Function myMacro(byval Vertices() as Vertex) as boolean", _
                              "  Return True", _
                              "End Function"}
        Dim js() As String = {"function myMacro(Vertices)", _
                              "{", _
                              "return (true);", _
                              "}"}
        Dim newCode As String = vbCrLf

        ' The match ignores case. "jscript" is accepted, although DefComboLanguages only sets
        ' "javascript" as a tag.
        Select Case scriptType.ToLower
            Case "vbscript"
                If txtCode.Text.ToString <> "" Then
                    newCode = txtCode.Text.ToString
                    For i = 0 To js.Length - 1
                        newCode = newCode.Replace(js(i), "")
                    Next
                    newCode = newCode.Replace(vb(0), "")
                    newCode = newCode.Replace(vb(2), "")
                End If
                txtCode.Text = vb(0) + newCode + vbCrLf + vb(1) + vbCrLf + vb(2)
            Case "javascript", "jscript"
                If txtCode.Text.ToString <> "" Then
                    newCode = txtCode.Text.ToString
                    For i = 0 To vb.Length - 1
                        newCode = newCode.Replace(vb(i), "")
                    Next
                    newCode = newCode.Replace(js(0), "")
                End If
                txtCode.Text = js(0) + vbCrLf + js(1) + vbCrLf + newCode + vbCrLf + js(2) + vbCrLf + js(3)
        End Select

    End Sub

    ''' <summary>
    ''' The Tag strings are what PlaceFunctionBasic and TryRun compare against, so a change here
    ''' must be matched there.
    ''' </summary>
    Private Sub DefComboLanguages()

        Dim cbiVBScript As New System.Windows.Controls.ComboBoxItem
        cbiVBScript.Content = "VB Script"
        cbiVBScript.Tag = "vbscript"
        AddHandler cbiVBScript.Selected, AddressOf PlaceFunctionBasic
        cboLanguage.Items.Add(cbiVBScript)

        Dim cbiJavascript As New System.Windows.Controls.ComboBoxItem
        cbiJavascript.Content = "JavaScript"
        cbiJavascript.Tag = "javascript"
        AddHandler cbiJavascript.Selected, AddressOf PlaceFunctionBasic
        cboLanguage.Items.Add(cbiJavascript)

    End Sub

    Private Sub btnRunScript_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRunScript.Click

        Dim strCode As String = txtCode.Text
        ' The Boolean that TryRun returns is discarded here.
        TryRun(strCode, _verts, _vertDict)

    End Sub

    ''' <summary>
    ''' Maps each vertex location to its array index and skips Nothing entries, so the indices still
    ''' match positions in _verts. A Nothing array yields an empty dictionary. Two vertices at the
    ''' same Point3D make Dictionary.Add throw ArgumentException.
    ''' </summary>
    Private Function GenerateVertDictionary() As Dictionary(Of Point3D, Integer)

        Dim verts As New Dictionary(Of Point3D, Integer)

        If _verts IsNot Nothing Then
            Dim iVert As Integer
            For iVert = 0 To _verts.Length - 1
                If _verts(iVert) IsNot Nothing Then
                    verts.Add(_verts(iVert).Location, iVert)
                End If
            Next
        End If

        Return verts

    End Function

    ''' <summary>
    ''' Handler for MacroGeneralFunctions.ScaleAllVertices. Every coordinate is multiplied by the
    ''' factor; with 25.4, (1, 2, 0) becomes (25.4, 50.8, 0). Unlike GenerateVertDictionary it does
    ''' not skip Nothing entries, so _verts and every entry must be set.
    ''' </summary>
    Private Sub ScaleVertices(ByVal _scale As Double)

        Dim i As Integer

        ' Locations are scaled in place and the same array is handed to the event. _vertDict is
        ' refilled in place, so its keys match the scaled positions.
        For i = 0 To _verts.Length - 1
            _verts(i).Location.X *= _scale
            _verts(i).Location.Y *= _scale
            _verts(i).Location.Z *= _scale
        Next

        ' The keys must be rebuilt because the old keys are the pre-scale locations. Refilling
        ' keeps the instance TryRun registered as VertexDictionary instead of replacing it with
        ' scaledDict.
        Dim scaledDict As Dictionary(Of Point3D, Integer) = GenerateVertDictionary()
        _vertDict.Clear()
        For Each entry As KeyValuePair(Of Point3D, Integer) In scaledDict
            _vertDict.Add(entry.Key, entry.Value)
        Next

        RaiseEvent Macro_UpdateVertices(_verts)
    End Sub

    ''' <summary>
    ''' Exposed to the script as FileIO. The load and save calls do no file work themselves: each
    ''' raises an event that TryRun wires to a Raise_ method, which re-raises it for the host.
    ''' </summary>
    Private Class MacroDiskIO

        Event Load_File(ByRef FileName As String)
        Public Sub LoadFile(ByRef FileName As String)
            RaiseEvent Load_File(FileName)
        End Sub
        Event Load_Files(ByRef FileNames() As String)
        Public Sub LoadFiles(ByRef FileNames() As String)
            RaiseEvent Load_Files(FileNames)
        End Sub
        Event Save_File(ByRef FileName As String, ByVal BodyNumber As Integer)
        Public Sub SaveFile(ByRef FileName As String)
            ' This overload sends -1 as BodyNumber.
            RaiseEvent Save_File(FileName, -1)
        End Sub
        Public Sub SaveFile(ByRef FileName As String, _
                            ByVal BodyNumber As Integer)

            RaiseEvent Save_File(FileName, BodyNumber)

        End Sub

        ''' <summary>
        ''' Lists the files directly inside Path, without subfolders, and copies them into an array.
        ''' With no matches, .Count - 1 is -1, so the array has length zero.
        ''' </summary>
        Public Function GetFileNames(ByVal Path As String) As String()

            With New List(Of String)(My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, "*.*"))
                GetFileNames = New String(.Count - 1) {}
                .CopyTo(GetFileNames)
            End With

        End Function
        Public Function GetFileNames(ByVal Path As String, _
                                     ByVal Format As String) As String()

            ' Same listing, filtered by one wildcard pattern such as "*.txt".
            With New List(Of String)(My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, Format))
                GetFileNames = New String(.Count - 1) {}
                .CopyTo(GetFileNames)
            End With

        End Function
        Public Function GetFileNames(ByVal Path As String, _
                                     ByVal Format() As String) As String()

            ' Same listing, with several wildcard patterns passed through to GetFiles.
            With New List(Of String)(My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, Format))
                GetFileNames = New String(.Count - 1) {}
                .CopyTo(GetFileNames)
            End With

        End Function

    End Class
    ''' <summary>
    ''' Exposed to the script as Modifier. Both methods end in ScaleAllVertices, which TryRun wires
    ''' to the form's ScaleVertices.
    ''' </summary>
    Private Class MacroGeneralFunctions

        ''' <summary>
        ''' Each constant is how many of that unit make one millimetre. Dividing by the input's
        ''' constant converts to millimetres, and multiplying by the output's constant converts on.
        ''' Example: "in" to "cm" gives 1 / 0.03937… = 25.4, then × 0.1 = 2.54. A name that matches
        ''' no Case leaves that side in millimetres.
        ''' </summary>
        Public Sub ConvertUnits(ByVal InputUnitName As String, _
                                ByVal OutputUnitName As String)

            Dim ConversionFactor As Double = 1.0

            Select Case InputUnitName.ToLower
                Case "a", "angstrom"
                    ConversionFactor /= 10000000.0
                Case "um", "micrometer"
                    ConversionFactor /= 1000.0
                Case "mm", "milimeter"
                    ConversionFactor /= 1.0
                Case "cm", "centimeter"
                    ConversionFactor /= 0.1
                Case "dm", "decimeter"
                    ConversionFactor /= 0.01
                Case "m", "meter"
                    ConversionFactor /= 0.001
                Case "km", "kilometer"
                    ConversionFactor /= 0.000001
                Case "mil", "thou"
                    ConversionFactor /= 39.37007874015748
                Case "in", "inch", "inches"
                    ConversionFactor /= 0.03937007874015748
                Case "ft", "foot", "feet"
                    ConversionFactor /= 0.0032808398950131237
                Case "yd", "yard", "yards"
                    ConversionFactor /= 0.0010936132983377078
                Case "mi", "mile", "miles"
                    ConversionFactor /= 6.21371192237334E-07
            End Select

            Select Case OutputUnitName.ToLower
                Case "a", "angstrom"
                    ConversionFactor *= 10000000.0
                Case "um", "micrometer"
                    ConversionFactor *= 1000.0
                Case "mm", "milimeter"
                    ConversionFactor *= 1.0
                Case "cm", "centimeter"
                    ConversionFactor *= 0.1
                Case "dm", "decimeter"
                    ConversionFactor *= 0.01
                Case "m", "meter"
                    ConversionFactor *= 0.001
                Case "km", "kilometer"
                    ConversionFactor *= 0.000001
                Case "mil", "thou"
                    ConversionFactor *= 39.37007874015748
                Case "in", "inch", "inches"
                    ConversionFactor *= 0.03937007874015748
                Case "ft", "foot", "feet"
                    ConversionFactor *= 0.0032808398950131237
                Case "yd", "yard", "yards"
                    ConversionFactor *= 0.0010936132983377078
                Case "mi", "mile", "miles"
                    ConversionFactor *= 6.21371192237334E-07
            End Select

            ' Only the factor is applied and no unit is stored, so the input name must be the unit
            ' the coordinates are actually in.
            RaiseEvent ScaleAllVertices(ConversionFactor)

        End Sub

        Event ScaleAllVertices(ByVal _scale As Double)
        Public Sub ScaleVertices(ByVal Scale As Double)

            RaiseEvent ScaleAllVertices(Scale)

        End Sub

    End Class
    ''' <summary>
    ''' Exposed to the script as App. Each call raises an event that TryRun forwards to Macro_NoGui
    ''' or Macro_Verbose.
    ''' </summary>
    Private Class MacroAppCommands

        Event Msg_Verbose(ByVal FileName As String)
        Event No_Gui()

        Public Sub NoGui()
            RaiseEvent No_Gui()
        End Sub

        Public Sub Verbose()
            ' Without a file name, the event carries an empty string.
            RaiseEvent Msg_Verbose("")
        End Sub
        Public Sub Verbose(ByVal FileName As String)
            RaiseEvent Msg_Verbose(FileName)
        End Sub

    End Class

    ''' <summary>
    ''' Returns True as soon as any of three attempts creates a ScriptControl; only the first
    ''' attempt also evaluates an expression. If that first attempt throws, the rethrow lands in the
    ''' outer Catch and the code goes on to the second attempt. The result is False only when the
    ''' last creation also throws.
    ''' </summary>
    Public Function TryActivateMMsscript() As Boolean

        Try
            Dim tester As New MSScriptControl.ScriptControl
            tester.Language = "VBScript"

            Try
                ' A trivial expression is evaluated to confirm the engine works.
                Dim result As Double = tester.Eval("1")
                Return CBool(result)
            Catch ex As Exception
                Throw ex
            End Try

        Catch ex As Exception
        End Try
        Try
            ' The field is only a probe here and is released at once; TryRun uses its own local
            ' control.
            scc = New MSScriptControl.ScriptControl
            scc = Nothing
            Return True
        Catch ex As Exception
            GoTo RegResult
        End Try
' Reached when the second creation fails; a final creation decides the result.
RegResult:
        Try
            Dim tester As New MSScriptControl.ScriptControl
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a fresh script control and picks JScript when the JavaScript item is selected,
    ''' VBScript otherwise. It registers the helpers, loads the code and calls myMacro with Verts as
    ''' its one argument. Any exception from AddCode or Run, such as a syntax error or a missing
    ''' myMacro, yields False.
    ''' </summary>
    Public Function TryRun(ByVal code As String, ByVal Verts() As Vertex, ByVal VertDict As Dictionary(Of Point3D, Integer)) As Boolean

        ' Activate Macro Engine
        Dim IsReady As Boolean = TryActivateMMsscript()
        ' A failed probe shows an error box and returns before any script is built.
        If Not IsReady Then
            MsgBox("Unable to register the MSScriptControl.OCX. Please register it manually to use this function.", MsgBoxStyle.Critical, "Error Accessing Object")
            Return False
        End If

        ' Start with a clean script control each run.
        Dim scc As New MSScriptControl.ScriptControl
        scc.Language = "VBScript"
        Dim selectedLanguage As System.Windows.Controls.ComboBoxItem = TryCast(cboLanguage.SelectedItem, System.Windows.Controls.ComboBoxItem)
        If selectedLanguage IsNot Nothing AndAlso selectedLanguage.Tag IsNot Nothing AndAlso selectedLanguage.Tag.ToString.ToLower = "javascript" Then
            scc.Language = "JScript"
        End If
        scc.Timeout = 0

        ' The helpers are created for this run only, so repeated runs do not pile handlers onto
        ' shared objects.
        Dim FileIO As New MacroDiskIO
        Dim Modifier As New MacroGeneralFunctions
        Dim App As New MacroAppCommands


        ' Add Event Handlers
        AddHandler FileIO.Load_File, AddressOf Raise_LoadFile
        AddHandler FileIO.Load_Files, AddressOf Raise_LoadFiles
        AddHandler FileIO.Save_File, AddressOf Raise_SaveFile
        AddHandler App.Msg_Verbose, AddressOf Raise_Verbose
        AddHandler App.No_Gui, AddressOf Raise_NoGUI
        ' Scaling goes to the form's own ScaleVertices instead of through a Raise_ forwarder.
        AddHandler Modifier.ScaleAllVertices, AddressOf ScaleVertices

        Dim bln As Boolean
        ' AllowUI lets the script show UI such as message boxes.
        scc.AllowUI = True
        scc.UseSafeSubset = True

        ' Vertices and VertexDictionary come from the fields, while myMacro's argument is the
        ' Verts parameter. btnRunScript_Click passes the fields, so there they refer to the same
        ' data.
        scc.AddObject("Vertices", _verts, False)
        scc.AddObject("VertexDictionary", _vertDict, False)
        scc.AddObject("FileIO", FileIO, False)
        scc.AddObject("Modifier", Modifier, False)
        scc.AddObject("App", App, False)

        Try
            bln = Nothing
            scc.AddCode(code)
            Dim args() As Object = {Verts}
            ' Only a result whose text is True or False parses; any other value leaves bln False.
            If Boolean.TryParse(scc.Run("myMacro", args), bln) = False Then bln = False
            TryRun = bln
        Catch ex As Exception
            TryRun = False
        End Try


    End Function
    ''' <summary>
    ''' The Raise_ methods re-raise helper events as public Macro_ events. Those delegates take file
    ''' names ByVal, so a change a host handler makes does not reach the script's variable.
    ''' </summary>
    Private Sub Raise_LoadFile(ByRef FileName As String)
        RaiseEvent Macro_Load_File(FileName)
    End Sub
    Private Sub Raise_LoadFiles(ByRef FileNames() As String)
        RaiseEvent Macro_Load_Files(FileNames)
    End Sub
    Private Sub Raise_SaveFile(ByRef FileName As String, ByVal BodyNumber As Integer)
        RaiseEvent Macro_Save_File(FileName, BodyNumber)
    End Sub
    Private Sub Raise_NoGUI()
        RaiseEvent Macro_NoGui()
    End Sub
    Private Sub Raise_Verbose(ByVal FileName As String)
        RaiseEvent Macro_Verbose(FileName)
    End Sub
    ''' <summary>
    ''' Events the host subscribes to; each is raised only while a running macro is calling the
    ''' helper objects.
    ''' </summary>
    Public Delegate Sub Macro_Load_FileEventHandler(ByVal FileName As String)
    Public Event Macro_Load_File As Macro_Load_FileEventHandler
    Public Delegate Sub Macro_Load_FilesEventHandler(ByVal FileNames() As String)
    Public Event Macro_Load_Files As Macro_Load_FilesEventHandler
    Public Delegate Sub Macro_Save_FileEventHandler(ByVal FileName As String, ByVal BodyNumber As Integer)
    Public Event Macro_Save_File As Macro_Save_FileEventHandler
    Public Delegate Sub Macro_UpdateVerticesEventHandler(ByVal Verts() As Vertex)
    Public Event Macro_UpdateVertices As Macro_UpdateVerticesEventHandler
    Public Delegate Sub Macro_NoGuiEventHandler()
    Public Event Macro_NoGui As Macro_NoGuiEventHandler
    Public Delegate Sub Macro_VerboseEventHandler(ByVal FileName As String)
    Public Event Macro_Verbose As Macro_VerboseEventHandler

    ''' <summary>
    ''' Only TryActivateMMsscript assigns this field, and it sets it back to Nothing. The local of
    ''' the same name in TryRun hides it.
    ''' </summary>
    Private scc As MSScriptControl.ScriptControl

End Class
