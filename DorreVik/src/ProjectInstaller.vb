Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' RunInstaller lets installutil register the service with the account and start mode set in
''' InitializeComponent.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

End Class
