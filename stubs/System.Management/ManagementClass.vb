' A plain stand-in for WMI (System.Management), which Windows has and these machines lack. It does
' not query the system: the instances of a WMI class are read from machine.txt beside this assembly,
' one section per instance headed by the class name ([Win32_Processor]), of Name=Value lines.
' Only what galriDor calls is here.

Public Class ManagementClass
    Private ReadOnly className As String

    Public Sub New(ByVal path As String)
        className = path
    End Sub

    Public Function GetInstances() As ManagementObjectCollection
        Dim machine = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(ManagementClass).Assembly.CodeBase).LocalPath), "machine.txt")
        Dim instances As New ManagementObjectCollection
        Dim current As ManagementObject = Nothing
        For Each line In IO.File.ReadAllLines(machine)
            line = line.Trim()
            If line.StartsWith("[") Then
                current = Nothing
                If String.Equals(line.Trim("["c, "]"c), className, StringComparison.OrdinalIgnoreCase) Then
                    current = New ManagementObject
                    instances.Add(current)
                End If
            ElseIf current IsNot Nothing AndAlso line.Contains("=") Then
                current.Properties.Values(line.Substring(0, line.IndexOf("="c)).Trim()) = line.Substring(line.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return instances
    End Function
End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
End Class

Public Class ManagementObject
    Public ReadOnly Property Properties As New PropertyDataCollection
End Class

Public Class PropertyDataCollection
    Friend ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' A property that the file doesn't give is null, as WMI's null properties are.
    Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
        Get
            Dim value As String = Nothing
            Values.TryGetValue(propertyName, value)
            Return New PropertyData With {.Value = value}
        End Get
    End Property
End Class

Public Class PropertyData
    Public Property Value As Object
End Class
