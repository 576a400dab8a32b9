Option Compare Text
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Partial Public Class windowScriptingDLR
#Region "Helper classes and Enums for Macros"
    Public Enum StringSearchOption
        StartsWith
        Contains
        EndsWith
    End Enum
#End Region

    ''' <summary>
    ''' The macro FileIO functions must be linked back to the main window by the use of events
    ''' for each case. Otherwise we'd have multiple cases of the same file IO functions!
    ''' The benefit of using events, this way, is that the graphics canvas (main window) 
    ''' gets updated. 
    ''' </summary>
    ''' <remarks></remarks>
#Region "Macro_Load_File"
    Public Event Macro_Load_File(FileName As String)
    Public Event Macro_Load_Files(FileNames() As String)
    Public Event Macro_Save_File(FileName As String, BodyNumber As Integer)
    Public Event Macro_UpdateVertices(Verts() As Vertex)
    Public Event Macro_NoGui()
    Public Event Macro_Verbose(FileName As String)
#End Region

#Region "vars"
    ''' <summary>
    ''' Variable pointing to memory location of the Vertex array for the current
    ''' part in the main window (assoicated with this macros parent window).
    ''' </summary>
    ''' <remarks></remarks>
    Dim _verts() As Vertex
    ''' <summary>
    ''' Dictionary of vertex location (point3d) and index In the main (array of the vertices).
    ''' Used for fast discovery of entries. This is needed for the Get Element method.
    ''' </summary>
    ''' <remarks></remarks>
    Dim _vertDict As Dictionary(Of Point3D, Integer)
    Dim scc As MSScriptControl.ScriptControl
#End Region

    Public Property MacroVertices As Vertex()
        Get
            Return _verts
        End Get
        Set(value As Vertex())
            _verts = value
            ' The lookup dictionary is rebuilt only when the whole array is assigned through this
            ' property.
            _vertDict = GenerateVertDictionary()
        End Set
    End Property

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' InitUI must come after InitializeComponent because it fills cboLanguage, which exists
        ' only once that call has run.
        InitUI()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub InitUI()
        Call DefComboLanguages()
        ' Selecting index 0 raises the first item's Selected handler, so the window opens with the
        ' VBScript template already in txtCode. DefComboLanguages attaches the handlers before
        ' this line runs.
        cboLanguage.SelectedIndex = 0
    End Sub


    ''' <summary>
    ''' Rewraps the current code in the template of the newly selected language. VB_Functionheader
    ''' holds the VBScript lines and VB_FunctionBody the JavaScript lines. The other language's
    ''' lines are stripped first, then the new wrapper is added.
    ''' </summary>
    Private Sub PlaceFunctionBasic(sender As Object, e As RoutedEventArgs)
        Dim ComboItm As ComboBoxItem
        ComboItm = TryCast(sender, ComboBoxItem)
        Dim ComboTag As String = ""
        ' Tag carries the language key, and an item without a Tag would throw here. Items built in
        ' DefComboLanguages always set one.
        If ComboItm IsNot Nothing Then ComboTag = ComboItm.Tag.ToString
        Dim VB_Functionheader(2) As String
        Dim VB_FunctionBody(3) As String
        VB_Functionheader(0) = "Private Function myMacro(byval Vertices() as Vertex) as boolean"
        VB_Functionheader(1) = "  Return True"
        VB_Functionheader(2) = "End Function"
        VB_FunctionBody(0) = "function myMacro(Vertices)"
        VB_FunctionBody(1) = "{"
        VB_FunctionBody(2) = "return (true);"
        VB_FunctionBody(3) = "}"
        ' When the textbox is empty, NewLine stays a bare line break, so the fresh template gets
        ' one blank body line.
        Dim NewLine As String = vbNewLine
        Dim i As Integer
        '1) First take the code from the textbox
        '2) Check if it has certain functions in it
        '3) Emply the non-required functions
        '4) Re-Place the functions in the selected language
        '5) Place code back into the textbox.
        Select Case ComboTag.ToLower
            Case "vbscript"
                If txtCode.Text.ToString <> "" Then
                    NewLine = txtCode.Text.ToString
                    For i = 0 To UBound(VB_FunctionBody)
                        ' Replace removes every occurrence of each template line anywhere in the
                        ' code, not only the wrapper lines.
                        NewLine = NewLine.Replace(VB_FunctionBody(i), "")
                    Next
                    NewLine = NewLine.Replace(VB_Functionheader(0), "")
                    NewLine = NewLine.Replace(VB_Functionheader(2), "")
                End If
                txtCode.Text = VB_Functionheader(0) & NewLine & vbNewLine & VB_Functionheader(1) & vbNewLine & VB_Functionheader(2)
            ' "jscript" is accepted as well, although DefComboLanguages only ever sets
            ' "javascript".
            Case "javascript", "jscript"
                If txtCode.Text.ToString <> "" Then
                    NewLine = txtCode.Text.ToString
                    For i = 0 To UBound(VB_Functionheader)
                        NewLine = NewLine.Replace(VB_Functionheader(i), "")
                    Next
                    NewLine = NewLine.Replace(VB_FunctionBody(0), "")
                End If
                txtCode.Text = VB_FunctionBody(0) & vbNewLine & VB_FunctionBody(1) & vbNewLine & NewLine & vbNewLine & VB_FunctionBody(2) & vbNewLine & VB_FunctionBody(3)
        End Select
    End Sub


    ''' <summary>
    ''' Each item gets its own Selected handler. PlaceFunctionBasic is driven by the tag, not the
    ''' display text.
    ''' </summary>
    Private Sub DefComboLanguages()
        Dim ComboItm As ComboBoxItem
        ComboItm = New ComboBoxItem
        ComboItm.Content = "VB Script"
        ComboItm.Tag = "vbscript"
        AddHandler ComboItm.Selected, AddressOf PlaceFunctionBasic
        cboLanguage.Items.Add(ComboItm)

        ComboItm = New ComboBoxItem
        ComboItm.Content = "JavaScript"
        ComboItm.Tag = "javascript"
        AddHandler ComboItm.Selected, AddressOf PlaceFunctionBasic
        cboLanguage.Items.Add(ComboItm)

    End Sub

    'Script run around..
    Private Sub btnRunScript_Click(sender As Object, e As RoutedEventArgs) Handles btnRunScript.Click
        Dim strCode As String
        strCode = txtCode.Text
        Call TryRun(strCode, _verts, _vertDict)
    End Sub

    ''' <summary>
    ''' Maps each vertex location to its array index. Nothing entries are skipped, so the stored
    ''' indices need not be consecutive. An empty dictionary comes back when no array is set. Two
    ''' vertices at the same location make Add throw an ArgumentException.
    ''' </summary>
    Private Function GenerateVertDictionary() As Dictionary(Of Point3D, Integer)
        Dim VertDict As New Dictionary(Of Point3D, Integer)
        If _verts Is Nothing Then Return VertDict
        Dim i As Integer
        For i = 0 To _verts.Length - 1
            If _verts(i) IsNot Nothing Then
                VertDict.Add(_verts(i).Location, i)
            End If
        Next
        Return VertDict
    End Function

#Region "Macro Functions"
    Private Sub ScaleVertices(Scale As Double)
        Dim i As Integer
        ' Requires _verts to be set and to hold no Nothing entries, otherwise this loop throws.
        ' Example: Scale 25.4 moves (1, 0, 2) to (25.4, 0, 50.8).
        For i = 0 To _verts.Length - 1
            _verts(i).Location.X *= Scale
            _verts(i).Location.Y *= Scale
            _verts(i).Location.Z *= Scale
        Next
        ' The same array is handed on, so the main window redraws with the scaled coordinates.
        RaiseEvent Macro_UpdateVertices(_verts)
    End Sub
#End Region


#Region "ScriptRunningFunctions"
    Public Function TryRun(code As String, Verts() As Vertex, VertDict As Dictionary(Of Point3D, Integer)) As Boolean


        Return False
    End Function
#End Region

#Region "Macro Events"
    Private Sub Raise_LoadFile(ByRef FileName As String)
        RaiseEvent Macro_Load_File(FileName)
    End Sub

    Private Sub Raise_LoadFiles(ByRef FileNames() As String)
        RaiseEvent Macro_Load_Files(FileNames)
    End Sub

    Private Sub Raise_SaveFile(ByRef FileName As String, BodyNumber As Integer)
        RaiseEvent Macro_Save_File(FileName, BodyNumber)
    End Sub

    Private Sub Raise_NoGUI()
        RaiseEvent Macro_NoGui()
    End Sub


    Private Sub Raise_Verbose(ByVal FileName As String)
        RaiseEvent Macro_Verbose(FileName)
    End Sub
#End Region


End Class
