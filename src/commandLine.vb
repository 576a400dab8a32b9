' Gives the process a Windows console and wraps console input and output. The constructor tries to
' attach to an existing process's console through kernel32 and falls back to allocating a new
' console, keeping the failure text in an error list. Each write goes to Console and, when
' WriteLogFile is on and LogFile is non-empty, is also appended to that file. Read and ReadKey
' wrap Console input, and WriteStatusValue overwrites earlier output in place with backspace
' characters. Close or Dispose releases the console with FreeConsole, and after Dispose the Errors
' list is Nothing.
Option Compare Text

Imports System.IO

Public Class commandLine
    Implements IDisposable

    Private _isAttached As Boolean = False
    Private _hasErrs As Boolean = False
    Private _errs As New List(Of String)
    Private _logToFile As Boolean = False
    Private _logFileLoc As String = ""

#Region " Win API Constructs "

    Private Declare Function AttachConsole Lib "kernel32.dll" (ByVal dwProcessId As Integer) As Boolean
    Private Declare Function FreeConsole Lib "kernel32.dll" () As Boolean
    Private Declare Auto Function AllocConsole Lib "kernel32.dll" () As Boolean
#End Region


#Region " Constructors "
    Public Sub New()
        ' The value -1 tells AttachConsole to use the parent process's console, such as the
        ' command prompt that started the program.
        CreateNew(-1)
    End Sub

    Public Sub New(ByVal ProcessID As Integer)
        CreateNew(ProcessID)
    End Sub

    ''' <summary>
    ''' When attaching fails, the Win32 error code is recorded and a new console is allocated so
    ''' later Console calls still have a window. The result of AllocConsole is not checked.
    ''' HasErrors is set only in this method.
    ''' </summary>
    Private Sub CreateNew(ByVal ProcID As Integer)
        Try
            'clear last error
            Err.Clear()
            ' The attach call reports failure through its return value.
            _isAttached = AttachConsole(ProcID)
            If Not _isAttached Then
                _hasErrs = True
                ' LastDllError has to be read straight after the API call, before any other call
                ' can replace it.
                Dim Notes As Integer = Err.LastDllError
                _errs.Add("AttachConsole failed with error " & Notes.ToString)
                _isAttached = False
                AllocConsole()
            Else
                _hasErrs = False
                _isAttached = True
            End If
        Catch ex As Exception
            _errs.Add(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Dispose already calls FreeConsole on its first run, so Close runs FreeConsole a second time.
    ''' </summary>
    Public Sub Close()
        Me.Dispose()
        FreeConsole()
    End Sub

    Protected disposed As Boolean = False
    ''' <summary>
    ''' The disposed flag makes later Dispose calls do nothing. Cleanup runs only when disposing is
    ''' True.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                FreeConsole()
                ' From this point on, the Errors property returns Nothing.
                _errs = Nothing
            End If
        End If
        disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public ReadOnly Property ProcessID() As Integer
        Get
            ' Always returns the current process's id, not the id that was passed to the
            ' constructor.
            Return Process.GetCurrentProcess.Id
        End Get
    End Property

    Public ReadOnly Property IsAttached() As Boolean
        Get
            Return _isAttached
        End Get
    End Property

    Public ReadOnly Property HasErrors() As Boolean
        Get
            Return _hasErrs
        End Get
    End Property

    Public ReadOnly Property Errors() As List(Of String)
        Get
            Return _errs
        End Get
    End Property

    Public Property WriteLogFile() As Boolean
        Get
            Return _logToFile
        End Get
        Set(ByVal Value As Boolean)
            _logToFile = Value
        End Set
    End Property

    Public Property LogFile() As String
        Get
            Return _logFileLoc
        End Get
        Set(ByVal Value As String)
            _logFileLoc = Value
        End Set
    End Property

    Public Sub WriteLine(ByVal Message As String)
        Console.WriteLine(Message)
        ' Every call opens the file in append mode and closes it again, so each message costs one
        ' file open. A path whose directory does not exist makes the StreamWriter constructor
        ' throw.
        If _logToFile AndAlso _logFileLoc <> "" Then
            Dim log As New StreamWriter(_logFileLoc, True)
            log.WriteLine(Message)
            log.Close()
        End If
    End Sub

    Public Sub Write(ByVal Message As String)
        Console.Write(Message)
        If _logToFile AndAlso _logFileLoc <> "" Then
            Dim log As New StreamWriter(_logFileLoc, True)
            log.Write(Message)
            log.Close()
        End If
    End Sub

    Public Sub WriteLine(ByVal Message As String, ByVal WaitForEnter As Boolean)
        Console.WriteLine(Message)
        If _logToFile AndAlso _logFileLoc <> "" Then
            Dim log As New StreamWriter(_logFileLoc, True)
            log.WriteLine(Message)
            log.Close()
        End If
        ' The entered line is read and thrown away, then a blank line is written.
        If WaitForEnter Then
            Console.ReadLine()
            Console.WriteLine()
        End If
    End Sub

    Public Sub Write(ByVal Message As String, ByVal WaitForEnter As Boolean)
        Console.Write(Message)
        If _logToFile AndAlso _logFileLoc <> "" Then
            Dim log As New StreamWriter(_logFileLoc, True)
            log.Write(Message)
            log.Close()
        End If
        If WaitForEnter Then
            Console.ReadLine()
            Console.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Writes only to the log file and never to the console. Nothing happens when logging is off or
    ''' no path is set.
    ''' </summary>
    Public Sub WriteToLog(ByVal Message As String)
        If _logToFile AndAlso _logFileLoc <> "" Then
            Dim log As New StreamWriter(_logFileLoc, True)
            log.WriteLine(Message)
            log.Close()
        End If
    End Sub

    Public Sub Beep()
        Console.Beep()
    End Sub


    Public Function Read() As String
        Dim t As String = Console.ReadLine
        ' At end of input ReadLine returns Nothing, which this method turns into "". The ReadLine
        ' methods below pass Nothing through unchanged.
        If t Is Nothing Then
            Return ""
        Else
            Return t
        End If
    End Function

    Public Function Read(ByVal Prompt As String) As String
        Console.Write(Prompt)
        Return Read()
    End Function

    Public Function ReadLine() As String
        Return Console.ReadLine
    End Function

    Public Function ReadLine(ByVal Prompt As String) As String
        Console.Write(Prompt)
        Return Console.ReadLine
    End Function

    Public Function ReadKey() As String
        Return Console.ReadKey.KeyChar
    End Function

    Public Function ReadKey(ByVal ShowKey As Boolean) As String
        ' ShowKey is negated because Console.ReadKey's argument means intercept, which hides the
        ' key.
        Return Console.ReadKey(Not ShowKey).KeyChar
    End Function

    Public Function ReadKey(ByRef Modifiers As ConsoleModifiers) As String
        Dim ck As ConsoleKeyInfo = Console.ReadKey
        ' The Shift, Alt and Control state is returned through the ByRef argument, next to the
        ' character.
        Modifiers = ck.Modifiers
        Return ck.KeyChar
    End Function

    Public Function ReadKey(ByVal ShowKey As Boolean, ByRef Modifiers As ConsoleModifiers) As String
        Dim ck As ConsoleKeyInfo = Console.ReadKey(Not ShowKey)
        Modifiers = ck.Modifiers
        Return ck.KeyChar
    End Function

    Public Sub WriteStatusValue(ByVal NewValue As Integer, ByVal BackSpaces As Integer, ByVal Units As String)
        Dim i As Integer
        ' BackSpaces backspaces are written; BackSpaces = 3 writes 3. A backspace only moves
        ' the cursor, so a shorter new value leaves old characters visible.
        For i = 1 To BackSpaces
            Console.Write(Chr(8))
        Next
        ' For example, NewValue 42, BackSpaces 3 and Units "%" move the cursor back three places
        ' and then write "42%".
        Console.Write(NewValue.ToString)
        If Units <> "" Then Console.Write(Units)
    End Sub

    Public Sub WriteStatusValue(ByVal OldValue As String, ByVal NewValue As String)
        Dim i As Integer
        ' Writes OldValue.Length backspaces, so "42%" gives 3. A Nothing OldValue throws.
        For i = 1 To OldValue.Length
            Console.Write(Chr(8))
        Next
        ' Calling ToString on a String returns the same text. A Nothing NewValue throws here.
        Console.Write(NewValue.ToString)
    End Sub

    Public Sub Clear()
        Console.Clear()
    End Sub

End Class
