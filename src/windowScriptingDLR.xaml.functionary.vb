' Holds nested helper classes for macros. The disk, unit and app classes do no work of their own
' besides listing folders and computing a scale factor: each request goes out as an event for a
' subscriber to carry out, and the classes share no state. NetScripter compiles a Visual Basic
' expression at run time into an in-memory assembly and evaluates it through reflection. With
' Option Compare Text, string comparisons in this file ignore case.
Option Compare Text
Imports System.Windows.Media.Media3D

Partial Public Class windowScriptingDLR
    ''' <summary>
    ''' Subscribers do the loading and saving. Because the event parameters are ByRef, a handler can
    ''' replace the file name, and the caller of LoadFile or SaveFile then sees the new value.
    ''' </summary>
    Private Class MacroDiskIO
        Public Event Load_File(ByRef FileName As String)
        Public Event Load_Files(ByRef FileNames() As String)
        Public Event Save_File(ByRef FileName As String, BodyNumber As Integer)

#Region "IOFunctions"
        Public Sub LoadFile(ByRef FileName As String)
            RaiseEvent Load_File(FileName)
        End Sub
        Public Sub LoadFiles(ByRef FileNames() As String)
            RaiseEvent Load_Files(FileNames)
        End Sub
        ''' <summary>
        ''' Without a body number, the event carries -1 as BodyNumber.
        ''' </summary>
        Public Sub SaveFile(ByRef FileName As String)
            RaiseEvent Save_File(FileName, -1)
        End Sub
        Public Sub SaveFile(ByRef FileName As String, BodyNumber As Integer)
            RaiseEvent Save_File(FileName, BodyNumber)
        End Sub
#End Region

#Region "DiskIO"
        ''' <summary>
        ''' Lists only files directly inside Path. For an empty folder the list count is 0, so the
        ''' array is declared with upper bound -1 and comes back with zero length.
        ''' </summary>
        Public Function GetFileNames(Path As String) As String()
            Dim FIleListing As New List(Of String)
            FIleListing.AddRange(My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, "*.*"))
            Dim FileNames(FIleListing.Count - 1) As String
            FIleListing.CopyTo(FileNames)
            Return FileNames
        End Function
        ''' <summary>
        ''' Format is a wildcard pattern passed straight to FileSystem.GetFiles, for example
        ''' "*.txt".
        ''' </summary>
        Public Function GetFileNames(ByVal Path As String, ByVal Format As String) As String()
            Dim FIleListing As New List(Of String)
            FIleListing.AddRange(My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, Format))
            Dim FileNames(FIleListing.Count - 1) As String
            FIleListing.CopyTo(FileNames)
            Return FileNames
        End Function
        Public Function GetFileNames(ByVal Path As String, ByVal Format() As String) As String()
            Dim FIleListing As New List(Of String)
            FIleListing.AddRange(My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, Format))
            Dim FileNames(FIleListing.Count - 1) As String
            FIleListing.CopyTo(FileNames)
            Return FileNames
        End Function
#End Region

    End Class

    Private Class MacroGeneralFunctions
        Public Event ScaleAllVertices(_scale As Double)

        ''' <summary>
        ''' Millimetres are the pivot unit. The factor is first divided by the number of input units
        ''' per millimetre, then multiplied by the number of output units per millimetre. For cm to
        ''' in: 1 / 0.1 = 10, then 10 × (1 / 25.4) ≈ 0.3937. A name matching no case leaves that
        ''' step unchanged, so two unknown names give a factor of 1.
        ''' </summary>
        Public Sub ConvertUnits(InputUnitName As String, OutputUnitName As String)
            Dim scale As Double = 1
            Select Case InputUnitName.ToLower
                Case "a", "angstrom"
                    scale /= 10000000
                Case "um", "micrometer"
                    scale /= 1000
                Case "mm", "milimeter"
                    scale /= 1
                Case "cm", "centimeter"
                    scale /= 0.1
                Case "dm", "decimeter"
                    scale /= 0.01
                Case "m", "meter"
                    scale /= 0.001
                Case "km", "kilometer"
                    scale /= 0.000001
                Case "mil", "thou"
                    scale /= 1000 / 25.4
                Case "in", "inch", "inches"
                    scale /= 1 / 25.4
                Case "ft", "foot", "feet"
                    scale /= 1 / (12 * 25.4)
                Case "yd", "yard", "yards"
                    scale /= 1 / (36 * 25.4)
                Case "mi", "mile", "miles"
                    scale /= 1 / (1760 * 36 * 25.4)
            End Select
            Select Case OutputUnitName.ToLower
                Case "a", "angstrom"
                    scale *= 10000000
                Case "um", "micrometer"
                    scale *= 1000
                Case "mm", "milimeter"
                    scale *= 1
                Case "cm", "centimeter"
                    scale *= 0.1
                Case "dm", "decimeter"
                    scale *= 0.01
                Case "m", "meter"
                    scale *= 0.001
                Case "km", "kilometer"
                    scale *= 0.000001
                Case "mil", "thou"
                    scale *= 1000 / 25.4
                Case "in", "inch", "inches"
                    scale *= 1 / 25.4
                Case "ft", "foot", "feet"
                    scale *= 1 / (12 * 25.4)
                Case "yd", "yard", "yards"
                    scale *= 1 / (36 * 25.4)
                Case "mi", "mile", "miles"
                    scale *= 1 / ((1760 * 36 * 25.4))
            End Select
            ' The vertices are not touched here; the computed factor is only handed to
            ' subscribers.
            RaiseEvent ScaleAllVertices(scale)
        End Sub

        Public Sub ScaleVertices(Scale As Double)
            RaiseEvent ScaleAllVertices(Scale)
        End Sub

    End Class

    Private Class MacroAppCommands
        Public Event Msg_Verbose(FileName As String)
        Public Event No_Gui()

        Public Sub NoGui()
            RaiseEvent No_Gui()
        End Sub

        ''' <summary>
        ''' With no file name, the event carries an empty string.
        ''' </summary>
        Public Sub Verbose()
            RaiseEvent Msg_Verbose("")
        End Sub

        Public Sub Verbose(ByVal FileName As String)
            RaiseEvent Msg_Verbose(FileName)
        End Sub

    End Class


#Region "Classes and Enums for supporting Scripting with DLRs"
    Public Class ReadDOM
        Public Class NetScripter

            ''' <summary>
            ''' The expression is placed after Return in a shared function of a generated class and
            ''' compiled. For example, "2*3+1" becomes "Return 2*3+1" and yields 7.0. The text must
            ''' be a valid expression convertible to Double, or ExecuteScript throws.
            ''' </summary>
            Public Function DoCalc(ByVal mathexp As String) As Double
                Dim codeBuilder As New System.Text.StringBuilder
                codeBuilder.AppendLine("Public Class DummyClass")
                codeBuilder.AppendLine("Public Shared Function DoCalc() As Double")
                codeBuilder.AppendLine("Return " & mathexp)
                codeBuilder.AppendLine("End Function")
                codeBuilder.AppendLine("End Class")
                Dim result As System.CodeDom.Compiler.CompilerResults = ExecuteScript(codeBuilder.ToString())
                ' The type and method names here must match the ones written into the generated
                ' source above.
                Dim method As System.Reflection.MethodInfo = result.CompiledAssembly.GetType("DummyClass").GetMethod("DoCalc")
                ' The target is Nothing because the generated function is Shared.
                Return CDbl(method.Invoke(Nothing, Nothing))
            End Function

            ''' <summary>
            ''' Compiles the source as a library kept in memory, referencing only System and
            ''' System.Windows.Forms. Scripts that need other assemblies fail to compile.
            ''' </summary>
            Public Shared Function ExecuteScript(ByVal scripttext As String) As System.CodeDom.Compiler.CompilerResults
                Dim pro As System.CodeDom.Compiler.CodeDomProvider = System.CodeDom.Compiler.CodeDomProvider.CreateProvider("VisualBasic")
                Dim param As New System.CodeDom.Compiler.CompilerParameters()
                param.GenerateExecutable = False
                param.GenerateInMemory = True
                param.IncludeDebugInformation = False
                param.TreatWarningsAsErrors = False
                With param
                    .ReferencedAssemblies.Add("system.dll")
                    .ReferencedAssemblies.Add("System.Windows.Forms.dll")
                End With
                Dim res As System.CodeDom.Compiler.CompilerResults = pro.CompileAssemblyFromSource(param, New String() {scripttext})
                ' Any entry in the Errors collection raises a generic exception, so the compiler's
                ' messages are not passed on to the caller.
                If res.Errors.Count <> 0 Then Throw New Exception("mupf!")
                Return res
            End Function
        End Class

    End Class
#End Region


End Class
