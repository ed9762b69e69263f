' Stand-in for WMI (System.Management), which Mono does not implement. The one query midaRo makes,
' Win32_SerialPort, lists the serial ports that the program can open here: the COMn entries of the
' working folder (the links that the sensor stand-in makes), named as Windows names them.
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementObjectSearcher
        Private ReadOnly query As String

        Public Sub New(queryString As String)
            query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim result As New ManagementObjectCollection
            If query.IndexOf("Win32_SerialPort", StringComparison.OrdinalIgnoreCase) < 0 Then Return result
            Dim names As New List(Of String)
            For Each entry As String In IO.Directory.GetFileSystemEntries(".", "COM*")
                If Regex.IsMatch(IO.Path.GetFileName(entry), "^COM[0-9]+$") Then names.Add(IO.Path.GetFileName(entry))
            Next
            names.Sort()
            For Each name As String In names
                Dim port As New ManagementObject
                port.Properties("Name") = New PropertyData With {.Value = "Serial Port (" & name & ")"}
                result.Add(port)
            Next
            Return result
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Public ReadOnly Properties As New Dictionary(Of String, PropertyData)
    End Class

    Public Class PropertyData
        Public Value As Object
    End Class

End Namespace
