' Keeps application settings in memory as named sections of string key/value pairs. The sections
' are read from and written to a text file where each section sits between <name> and </name>
' lines and each entry is a "key =value" line. Load must run first: it records the path, creates
' the file from built-in defaults when absent, and then always parses the file into the shared
' CFG_Data. The nested Main and Onshape classes each own one section, named by their RootName, and
' reach it through typed properties. A key missing from a section falls back to the defaults their
' GetDefaults call captured.
Option Compare Text
Imports System.IO

Public Class AppCFG

    Private Shared CFG_File As String
    ''' <summary>
    ''' Maps a section name to that section's key/value dictionary. Both levels use the default
    ''' case-sensitive comparer, so lookups rely on keys being stored lowercase; the = comparisons,
    ''' which Option Compare Text makes case-insensitive, work differently.
    ''' </summary>
    Private Shared CFG_Data As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
    Public Shared Sub Load(ByVal FileName As String)
        CFG_File = FileName
        ' Both branches call GetDefaults on each section class, directly or through Init, which is
        ' what fills their _defaults fallbacks before any property read.
        If My.Computer.FileSystem.FileExists(CFG_File) = False Then
            ' On first run the defaults become the live sections and are written out, so LoadData
            ' below reads back what was just saved.
            Init()
            Save()
        Else
            Main.GetDefaults()
            Onshape.GetDefaults()
        End If
        LoadData()
    End Sub
    Public Shared Sub Save()
        SaveData()
    End Sub
    Public Shared Sub Init()
        ' Add throws if the section is already present; on the first-run path CFG_Data is still
        ' empty.
        CFG_Data.Add(Main.RootName, Main.GetDefaults)
        CFG_Data.Add(Onshape.RootName, Onshape.GetDefaults)
    End Sub

    Private Shared Sub LoadData()
        ' Reads with the code page 1252 encoding held in AppInfo.SysEncoding.
        Dim sR As StreamReader = New StreamReader(CFG_File, AppInfo.SysEncoding)
        Dim sData As String = sR.ReadToEnd
        sR.Close()
        sR.Dispose()
        ' Splitting on both CR and LF and removing empty entries handles CRLF or bare LF endings
        ' and drops blank lines.
        Dim tMain() As String = sData.Split(New String() {vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)

        Dim tCategory As String = "null"
        Dim tCollect As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
        Dim tDict As Dictionary(Of String, String)
        For Each row In tMain
            ' A line starting with < is a section tag; for "<cfg_main>" the split on angle
            ' brackets leaves "cfg_main". Closing tags are ignored, so a section runs until the
            ' next opening tag.
            If Mid(row, 1, 1) = "<" Then
                Dim tVal() = row.Split(New Char() {CChar("<"), CChar(">")}, StringSplitOptions.RemoveEmptyEntries)
                If tVal.Length > 0 Then
                    If Not Mid(row, 1, 2) = "</" Then   'not an end of section tag.
                        tCategory = tVal(0)
                        tDict = New Dictionary(Of String, String)
                        ' Add throws if the same section name opens twice in the file.
                        tCollect.Add(tCategory, tDict)
                    End If
                End If
            Else
                ' A "#" acts as a second separator, so "   work_unit =mm # note" gives "
                ' work_unit ", "mm " and " note". Only the first two pieces are used and the value
                ' is kept untrimmed. A line with nothing after "=" yields one piece and is
                ' skipped.
                Dim tVal() = row.Split(New String() {"=", "#"}, StringSplitOptions.RemoveEmptyEntries)
                If tVal.Length > 1 Then
                    Dim tParam As String = Trim(tVal(0).ToLower)
                    ' When a key repeats within a section, the first occurrence wins.
                    If Not tCollect(tCategory).ContainsKey(tParam) Then
                        tCollect(tCategory).Add(tParam, tVal(1))
                    End If
                End If
            End If
        Next
        ' The whole map is replaced, so a section absent from the file is gone afterwards, and
        ' GetParam on it would throw KeyNotFoundException.
        CFG_Data = New Dictionary(Of String, Dictionary(Of String, String))(tCollect)
    End Sub
    Private Shared Sub SaveData()
        ' False overwrites the file each time rather than appending.
        Dim sW As StreamWriter = New StreamWriter(CFG_File, False)
        For Each section In CFG_Data
            sW.WriteLine("<" & section.Key & ">")
            For Each row In section.Value
                ' Writes "   key =value", the shape LoadData parses: there the key is trimmed and
                ' lowercased and the value kept as written.
                sW.WriteLine("   " & row.Key.ToLower & " =" & row.Value)
            Next
            sW.WriteLine("</" & section.Key & ">")
        Next
        sW.Close()
        sW.Dispose()
    End Sub


    Public Class Main
        ''' <summary>
        ''' Fallback values set by GetDefaults; GetParam reads it, so it is Nothing until
        ''' GetDefaults has run.
        ''' </summary>
        Private Shared _defaults As Dictionary(Of String, String)
        Private Shared _rootName As String = "cfg_main"
        Public Shared ReadOnly Property RootName() As String
            Get
                Return _rootName
            End Get
        End Property
        Private Shared Function GetParam(ByVal ParamName As String) As String
            Dim tVal As String = ""
            ' A stored value takes priority; a key absent from the section falls back to the
            ' default, and a key absent from both throws.
            If CFG_Data(_rootName).TryGetValue(ParamName, tVal) Then
                Return tVal
            End If
            Return _defaults(ParamName)
        End Function
        Private Shared Sub SetParam(ByVal ParamName As String, ByVal Value As String)
            If CFG_Data(_rootName).ContainsKey(ParamName) Then
                CFG_Data(_rootName)(ParamName) = Value
            Else
                CFG_Data(_rootName).Add(ParamName, Value)
            End If
        End Sub
        ''' <summary>
        ''' Returns a fresh dictionary and keeps a separate copy as _defaults, so SetParam edits to
        ''' the section built from the returned one never change the fallbacks.
        ''' </summary>
        Public Shared Function GetDefaults() As Dictionary(Of String, String)
            Dim paramList As Dictionary(Of String, String) = New Dictionary(Of String, String)
            paramList.Add("work_unit", "mm")
            paramList.Add("work_unit_name", "millimeter")
            _defaults = New Dictionary(Of String, String)(paramList)
            Return paramList
        End Function

        'WorkUnits Management
        '-------------------------
        Public Shared Property WorkUnitName() As String
            Get
                Return GetParam("work_unit_name")
            End Get
            Set(ByVal value As String)
                SetParam("work_unit_name", value.ToLower)
            End Set
        End Property
        Public Shared Property WorkUnits() As String
            Get
                Return GetParam("work_unit")
            End Get
            Set(value As String)
                SetParam("work_unit", value.ToLower)
                ' The value is read back through the getter and mapped to its full name. For
                ' example "IN" is stored as "in" and sets WorkUnitName to "inch", while an unknown
                ' unit such as "km" resets both to mm and millimeter.
                Select Case WorkUnits
                    Case "mm" : WorkUnitName = "millimeter"
                    Case "cm" : WorkUnitName = "centimeter"
                    Case "m" : WorkUnitName = "meter"
                    Case "in" : WorkUnitName = "inch"
                    Case "ft" : WorkUnitName = "foot"
                    Case "yd" : WorkUnitName = "yard"
                    Case Else
                        SetParam("work_unit", "mm")
                        WorkUnitName = "millimeter"
                End Select
            End Set
        End Property
    End Class
    Public Class Onshape
        Private Shared _defaults As Dictionary(Of String, String)
        Private Shared _rootName As String = "cfg_onshape"
        Public Shared ReadOnly Property RootName() As String
            Get
                Return _rootName
            End Get
        End Property
        ''' <summary>
        ''' Same lookup rule as Main.GetParam, against the cfg_onshape section.
        ''' </summary>
        Private Shared Function GetParam(ByVal ParamName As String) As String
            Dim tVal As String = ""
            If CFG_Data(_rootName).TryGetValue(ParamName, tVal) Then
                Return tVal
            End If
            Return _defaults(ParamName)
        End Function
        Private Shared Sub SetParam(ByVal ParamName As String, ByVal Value As String)
            If CFG_Data(_rootName).ContainsKey(ParamName) Then
                CFG_Data(_rootName)(ParamName) = Value
            Else
                CFG_Data(_rootName).Add(ParamName, Value)
            End If
        End Sub
        Public Shared Function GetDefaults() As Dictionary(Of String, String)
            Dim paramList As Dictionary(Of String, String) = New Dictionary(Of String, String)
            paramList.Add("angle_tolerance_degrees", "20")
            ' ToString here and in the setters uses the current culture, as does CDbl in the
            ' getters, so 0.1 is written as "0.1" or "0,1" depending on the culture's decimal
            ' separator.
            paramList.Add("chord_tolerance_mm", (0.1).ToString())
            paramList.Add("max_facet_width_mm", (10.0).ToString())
            paramList.Add("min_facet_width_mm", (0.1).ToString())
            paramList.Add("user_units", "mm")
            _defaults = New Dictionary(Of String, String)(paramList)
            Return paramList
        End Function

        'Indexes Management
        '-------------------------
        Public Shared Property AngleTolerance() As Double
            Get
                ' CDbl throws InvalidCastException when the stored text is not a number in the
                ' current culture.
                Return CDbl(GetParam("angle_tolerance_degrees"))
            End Get
            Set(ByVal value As Double)
                SetParam("angle_tolerance_degrees", value.ToString())
            End Set
        End Property
        Public Shared Property ChordTolerance() As Double
            Get
                Return CDbl(GetParam("chord_tolerance_mm"))
            End Get
            Set(ByVal value As Double)
                SetParam("chord_tolerance_mm", value.ToString())
            End Set
        End Property
        Public Shared Property MaxFacetWidth() As Double
            Get
                Return CDbl(GetParam("max_facet_width_mm"))
            End Get
            Set(ByVal value As Double)
                SetParam("max_facet_width_mm", value.ToString())
            End Set
        End Property
        Public Shared Property MinFacetWidth() As Double
            Get
                Return CDbl(GetParam("min_facet_width_mm"))
            End Get
            Set(ByVal value As Double)
                SetParam("min_facet_width_mm", value.ToString())
            End Set
        End Property
        Public Shared Property UserUnits() As String
            Get
                Return GetParam("user_units")
            End Get
            Set(ByVal value As String)
                ' Stored as given, without the lowercasing the Main unit setters apply.
                SetParam("user_units", value)
            End Set
        End Property
    End Class
End Class
