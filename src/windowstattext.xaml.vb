Option Compare Text

Imports System.Windows.Controls

Public Class windowStatText
  ''' <summary>
  ''' Stays 0 until a button is pressed.
  ''' </summary>
  Private _btn As Integer
  Public Event ButtonClick(ByVal ButtonNumber As Integer, ByVal Data As Object)
  ''' <summary>
  ''' -1 means no button closes the window.
  ''' </summary>
  Private _btnIsCancel As Integer = -1
  ''' <summary>
  ''' Passed unchanged with every ButtonClick event.
  ''' </summary>
  Public DataTag As Object

  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()
  End Sub

  ' Last Button Pressed
  Public ReadOnly Property ButtonPressed() As Integer

    Get
      Return _btn
    End Get

  End Property

  ' Property that when the button is pressed, that the window closes.
  Public Property CancelButton() As Integer

    Get
      Return _btnIsCancel
    End Get

    Set(value As Integer)
      _btnIsCancel = value
    End Set

  End Property

  Private Sub BtnPressed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click, Button2.Click, Button3.Click, Button4.Click

    ' Get control
    Dim pressedButton As Button = TryCast(sender, Button)

    ' TryCast yields Nothing for a sender that is not a Button, and then nothing happens.
    If pressedButton IsNot Nothing Then

      ' Determine which button is pressed.
      Select Case pressedButton.Tag.ToString().ToLower()

        Case "btn1"
          _btn = 1

          ' Close if we're the cancel button.
          If _btnIsCancel = 1 Then Me.Close()

        Case "btn2"
          _btn = 2

          ' Close if we're the cancel button.
          If _btnIsCancel = 2 Then Me.Close()

        Case "btn3"
          _btn = 3

          ' Close if we're the cancel button.
          If _btnIsCancel = 3 Then Me.Close()

        Case "btn4"
          _btn = 4

          ' Close if we're the cancel button.
          If _btnIsCancel = 4 Then Me.Close()

      End Select

      ' The event is raised even after the window has closed on the cancel button.
      RaiseEvent ButtonClick(_btn, DataTag)

    End If

  End Sub

End Class
