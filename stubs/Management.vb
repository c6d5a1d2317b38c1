' Stands in for System.Management (WMI), which Mono does not implement: tryLogin (ConexionDB.vb) reads the
' baseboard serial number through Win32_Baseboard. A module's types are promoted to its namespace, which is
' searched before the files' imports, so Management.SelectQuery and the others bind here.
' Win32_Baseboard answers one board whose SerialNumber is /sys/class/dmi/id/board_serial (empty where unreadable).
Public Module Management
    Public Class SelectQuery
        Public ReadOnly ClassName As String

        Public Sub New(ByVal className As String)
            Me.ClassName = className
        End Sub
    End Class

    Public Class ManagementObject
        Private ReadOnly propiedades As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal nombre As String, ByVal valor As Object)
            propiedades(nombre) = valor
        End Sub

        Default Public ReadOnly Property Item(ByVal nombre As String) As Object
            Get
                Return propiedades(nombre)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly consulta As SelectQuery

        Public Sub New(ByVal query As SelectQuery)
            consulta = query
        End Sub

        Public Function [Get]() As List(Of ManagementObject)
            Dim objetos As New List(Of ManagementObject)
            If String.Equals(consulta.ClassName, "Win32_Baseboard", StringComparison.OrdinalIgnoreCase) Then
                Dim serie As String = ""
                Try
                    serie = IO.File.ReadAllText("/sys/class/dmi/id/board_serial").Trim()
                Catch ex As Exception
                End Try
                objetos.Add(New ManagementObject("SerialNumber", serie))
            End If
            Return objetos
        End Function
    End Class
End Module
