' A WPF window for building a XAML page by hand. The user can show or hide slider rows and columns
' and a floating button panel, load a logo image and a link, and drag the panel and logo by
' rewriting their margins. The layout is written out through the XAMLCustomWriter in XAMLData,
' either to a temp file that the shell opens as a preview or to a path the user picks, so XAMLData
' must be assigned before Preview or Save runs. Each draggable element keeps its own pressed flag
' and last mouse point, which the mouse handlers share.
Option Compare Text

Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

Public Class windowXAML

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Variables"

    ''' <summary>
    ''' Kept so the title dialog reopens prefilled with the last entry.
    ''' </summary>
    Dim WindowTitle As String
    Dim BGImage As RenderTargetBitmap
    ''' <summary>
    ''' Last mouse position relative to ColCtr while dragging the panel; each move adds the change
    ''' since this point and then replaces it.
    ''' </summary>
    Dim BtnLoc As Point
    Dim BtnPressed As Boolean
    Dim LogLoc As Point
    Dim LogPressed As Boolean

    Dim LogoBitmap As BitmapImage
    ''' <summary>
    ''' Only stored; the shown code reads it back solely as the InputBox default.
    ''' </summary>
    Dim LogoLink As String

    Dim _XAML As XAMLCustomWriter


#End Region

#Region "Properties"
    ''' <summary>
    ''' The XAML Class that is used to creat custom XAML files
    ''' </summary>
    Public Property XAMLData() As XAMLCustomWriter
        Get
            Return _XAML
        End Get
        Set(ByVal value As XAMLCustomWriter)
            _XAML = value
        End Set
    End Property

    ''' <summary>
    ''' The back ground image for the Window.
    ''' </summary>
    Public Property BackgroundImage() As RenderTargetBitmap
        Get
            Return BGImage
        End Get
        Set(ByVal value As RenderTargetBitmap)
            BGImage = value
            ' Assigning the property also shows the bitmap in CtrImage at once.
            CtrImage.Source = BGImage
        End Set
    End Property

    ''' <summary>
    ''' Temporary files that need to be deleted following use of XAML Window
    ''' </summary>
    Dim _tmpFiles As New System.Collections.ArrayList
    ''' <summary>
    ''' Returns the same ArrayList that Preview appends to, so callers see every preview path
    ''' gathered so far; this class never deletes them.
    ''' </summary>
    Public ReadOnly Property FilesToDelete()
        Get
            Return _tmpFiles
        End Get
    End Property

#End Region

    Private Sub SetWindowTitle() Handles BtnTitle.Click
        ' InputBox returns an empty string on Cancel, so cancelling also resets the title to the
        ' plain form.
        Dim tmpTitle As String = InputBox("Window Title=", "Set XAML Window Title", WindowTitle)
        Try
            WindowTitle = tmpTitle
            If tmpTitle <> "" Then
                Title = "XAML Generator (" & WindowTitle & ")"
            Else
                Title = "XAML Generator"
            End If
        Catch errmsg As Exception

        End Try
    End Sub

    Private Sub DisplaySliders() Handles BtnSliders.Unchecked, BtnSliders.Checked

        ' IsChecked is a nullable Boolean, so comparing with True treats an indeterminate state as
        ' unchecked; Auto sizes the four outer rows and columns to their content, and zero
        ' collapses them around the centre.
        If BtnSliders.IsChecked = True Then
            RowTop.Height = System.Windows.GridLength.Auto
            RowBottom.Height = System.Windows.GridLength.Auto
            ColLeft.Width = System.Windows.GridLength.Auto
            ColRight.Width = System.Windows.GridLength.Auto
        Else
            RowTop.Height = New GridLength(0)
            RowBottom.Height = New GridLength(0)
            ColLeft.Width = New GridLength(0)
            ColRight.Width = New GridLength(0)
        End If

    End Sub

    Private Sub DisplayButtons() Handles BtnButtons.Unchecked, BtnButtons.Checked
        Try
            If BtnButtons.IsChecked = True Then
                FloatingPanel.Visibility = Windows.Visibility.Visible
            Else
                ' Hidden keeps the panel's layout space, and the MouseEnter handler checks for
                ' Hidden to withhold the move cursor.
                FloatingPanel.Visibility = Windows.Visibility.Hidden
            End If
        Catch errmsg As Exception

        End Try

    End Sub

    Private Sub GetLogo() Handles BtnLogo.Click
        Dim tmpString As String = InputBox("Address to Logo file (Full address) : ", "Logo Image Address")

        Try
            ' The entry must be a full URI or absolute path; anything else throws here and is
            ' reported in the message box.
            Dim fileURI As Uri = New Uri(tmpString)
            Dim NewBitMap As New BitmapImage(fileURI)
            LogoBitmap = NewBitMap
            ImgLogo.Height = LogoBitmap.Height
            ImgLogo.Width = LogoBitmap.Width
            ImgLogo.Source = LogoBitmap
            ' The link button only becomes usable after a logo has loaded without error.
            BtnLogoLink.IsEnabled = True
        Catch ex As Exception
            MsgBox("An Error occured:" + vbCrLf & ex.Message)

        End Try

    End Sub

    Private Sub GetLink() Handles BtnLogoLink.Click
        Dim tmpLink As String = InputBox("Link Logo to URL:", "Logo Link", LogoLink)

        Try
            LogoLink = tmpLink.ToString

        Catch ex As Exception
            MsgBox("Error :" & vbCrLf & ex.Message)

        End Try

    End Sub

    Private Sub Preview() Handles BtnPreview.Click
        Try
            Dim tmpFilePath As String = System.IO.Path.GetTempFileName()
            ' GetTempFileName creates an empty .tmp file; dropping its last three characters and
            ' appending "xaml" turns "C:\T\tmpA1.tmp" into "C:\T\tmpA1.xaml".
            Dim tmpFileName As String = Mid(tmpFilePath, 1, Len(tmpFilePath) - 3) & "xaml"

            Dim arrFileName() As String = tmpFileName.Split("\"c)
            ' RenameFile takes only the new file name, so the last path segment is passed.
            My.Computer.FileSystem.RenameFile(tmpFilePath, arrFileName(arrFileName.Length - 1))

            _XAML.WriteXAMLFile(tmpFileName)
            _tmpFiles.Add(tmpFileName)

            ' Shell execute opens the file with whichever program is registered for .xaml.
            Process.Start(New ProcessStartInfo With {.FileName = tmpFileName, .UseShellExecute = True})


        Catch ex As Exception
            MsgBox("Error: " & vbCrLf & ex.Message)

        End Try

    End Sub

    Private Sub Save() Handles BtnSave.Click
        Dim SaveDig As New Microsoft.Win32.SaveFileDialog
        With SaveDig
            .Filter = "XAML Files(*.xaml)|*.xaml|All Files(*.*)|*.*"
            .FilterIndex = 1
            .OverwritePrompt = True
        End With
        ' ShowDialog returns a nullable Boolean; only an explicit True writes the file.
        If SaveDig.ShowDialog = True Then


            _XAML.WriteXAMLFile(SaveDig.FileName)
            txtDone.Visibility = Windows.Visibility.Visible

        End If

    End Sub

    Private Sub windowXAML_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
        Dim tmpThick As New Thickness
        ' Before layout runs, ActualHeight and ActualWidth are 0 and BtnLoc is still (0,0), so the
        ' panel starts with a zero margin.
        tmpThick.Top = CtrImage.ActualHeight / 2 - BtnLoc.Y
        tmpThick.Left = CtrImage.ActualWidth / 2 - BtnLoc.X
        FloatingPanel.Margin = tmpThick

        BtnPressed = False
        LogPressed = False

        BtnLoc = New Point(0, 0)
        LogLoc = New Point(0, 0)

    End Sub

#Region "FloatingButtons"

    Private Sub BtnRect_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles BtnRect.MouseEnter
        If FloatingPanel.Visibility <> Windows.Visibility.Hidden Then
            BtnRect.Cursor = Cursors.SizeAll
        End If
    End Sub

    Private Sub BtnRect_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles BtnRect.MouseLeave
        BtnRect.Cursor = Nothing
        ' Leaving the rectangle ends the drag, because a fast move can carry the pointer off it
        ' and the button-up event would then be missed.
        BtnPressed = False
    End Sub

    Private Sub BtnRect_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles BtnRect.MouseLeftButtonDown
        BtnPressed = True
        ' Measured against ColCtr, the same reference MouseMove uses, so the change between points
        ' stays consistent.
        BtnLoc = e.GetPosition(ColCtr)
    End Sub

    Private Sub BtnRect_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles BtnRect.MouseLeftButtonUp
        BtnPressed = False

    End Sub

    Private Sub BtnRect_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles BtnRect.MouseMove
        Dim tmpPoint As Point = e.GetPosition(ColCtr)
        If BtnPressed Then
            Dim tmpThick As New Thickness
            ' The change is doubled: a move of 5 down and 3 right from BtnLoc adds 10 to Top and
            ' subtracts 6 from Right. A fresh Thickness also resets Left and Bottom to 0 on every
            ' move.
            Dim ScrFact As Double = 2
            tmpThick.Top = FloatingPanel.Margin.Top + (tmpPoint.Y - BtnLoc.Y) * ScrFact
            tmpThick.Right = FloatingPanel.Margin.Right - (tmpPoint.X - BtnLoc.X) * ScrFact
            FloatingPanel.Margin = tmpThick

            ' Resetting the reference point means the next move adds only its own change.
            BtnLoc = tmpPoint

        End If
    End Sub

#End Region

#Region "Logo Buttons"
    Private Sub ImgLogo_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles ImgLogo.MouseEnter
        ' Logo dragging mirrors the panel logic, using LogPressed and LogLoc in place of
        ' BtnPressed and BtnLoc.
        If ImgLogo.Visibility <> Windows.Visibility.Hidden Then
            ImgLogo.Cursor = Cursors.SizeAll
        End If

    End Sub

    Private Sub ImgLogo_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles ImgLogo.MouseLeave
        ImgLogo.Cursor = Nothing
        LogPressed = False

    End Sub

    Private Sub ImgLogo_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ImgLogo.MouseLeftButtonDown
        LogPressed = True
        LogLoc = e.GetPosition(ColCtr)
    End Sub

    Private Sub ImgLogo_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ImgLogo.MouseLeftButtonUp
        LogPressed = False
    End Sub

    Private Sub ImgLogo_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles ImgLogo.MouseMove
        Dim tmpPoint As Point = e.GetPosition(ColCtr)
        If LogPressed Then
            Dim tmpThick As New Thickness
            Dim ScrFact As Double = 2
            ' Same doubled change as the panel, applied to the logo's Top and Right margins.
            tmpThick.Top = ImgLogo.Margin.Top + (tmpPoint.Y - LogLoc.Y) * ScrFact
            tmpThick.Right = ImgLogo.Margin.Right - (tmpPoint.X - LogLoc.X) * ScrFact
            ImgLogo.Margin = tmpThick

            LogLoc = tmpPoint

        End If
    End Sub
#End Region

End Class
