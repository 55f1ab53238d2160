' STAND-IN, not the real library: the USB printer layer that DorreVik calls (Zebra.Printing's
' device enumeration and fah.usb's PJL exchange). No registry serves those libraries, and here no
' printer is plugged in: the printers are read from ImpressorasUsb.txt beside the services.
Imports System.Collections.Specialized
Imports System.IO

Namespace Zebra.Printing

    Public Class UsbPrinterConnector

        ' Interface class of USB printers, under which Windows lists their device paths.
        Friend Const ClasseUsbPrint As String = "{28d78fad-5a12-11d1-ae5b-0000f803a8c2}"

        ''' <summary>Printer number -> "device path,model" of each printer in the data file.</summary>
        Public Shared Function EnumDevices(ByVal opcao1 As Boolean, ByVal opcao2 As Boolean, ByVal opcao3 As Boolean) As NameValueCollection
            Dim devices As New NameValueCollection
            For Each impressora In fah.usb.conn.Impressoras()
                Dim caminho As String = "\\?\usb#" & impressora(0) & "#" & impressora(1) & "#" & ClasseUsbPrint
                devices.Add("USB" & (devices.Count + 1).ToString("000"), caminho & "," & impressora(2))
                ' As Windows does when the printer is plugged in: its serial number in the registry.
                Using chave = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Control\DeviceClasses\" & ClasseUsbPrint & "\" & caminho.Replace("\\?\", "##?#") & "\#\Device Parameters")
                    chave.SetValue("Serial Number", impressora(1))
                End Using
            Next
            Return devices
        End Function

    End Class

End Namespace

Namespace fah.usb

    Public Class conn

        Private Shared ReadOnly ultimocomando As New Dictionary(Of String, String)

        Friend Shared Function Impressoras() As List(Of String())
            Dim lista As New List(Of String())
            For Each linha In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ImpressorasUsb.txt"))
                If linha.Trim <> "" AndAlso Not linha.StartsWith("#") Then lista.Add(linha.Split(";"c))
            Next
            Return lista
        End Function

        Public Shared Sub SendPJLCommandToUSB(ByVal comando As String, ByVal caminho As String)
            SyncLock ultimocomando
                ultimocomando(caminho) = comando
            End SyncLock
        End Sub

        ''' <summary>
        ''' The printer's PJL reply to the command last sent to it, when that reply carries the
        ''' variable <paramref name="chave"/>; "" when the printer gives none.
        ''' </summary>
        Public Shared Function ReadPJLFromUsb(ByVal caminho As String, ByVal chave As String) As String
            Dim comando As String = Nothing
            SyncLock ultimocomando
                If Not ultimocomando.TryGetValue(caminho, comando) OrElse Not comando.EndsWith(chave) Then Return ""
            End SyncLock
            For Each impressora In Impressoras()
                If Not caminho.Contains("#" & impressora(0) & "#" & impressora(1) & "#") Then Continue For
                If chave = "ID" Then Return "@PJL " & comando & vbCrLf & """" & impressora(2) & """" & vbCrLf
                For Each resposta In impressora.Skip(3)
                    If resposta.StartsWith(chave & "=") Then Return "@PJL " & comando & vbCrLf & resposta & vbCrLf
                Next
            Next
            Return ""
        End Function

    End Class

End Namespace
