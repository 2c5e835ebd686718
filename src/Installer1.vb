' Supplies the installer class for this project; its constructor only calls InitializeComponent.
Imports System.Configuration.Install
Public Class Installer1
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
