' Stand-in for Windows Management Instrumentation, which is not on this machine. It answers
' the four queries getmac makes from this machine's own files under /sys and /proc.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.System.Management
    Public Class ManagementObject
        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return Properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly Query As String

        Public Sub New(ByVal queryString As String)
            Query = queryString
        End Sub

        Public Function [Get]() As List(Of ManagementObject)
            Dim result As New List(Of ManagementObject)
            Dim associators As Match = Regex.Match(Query, "\{(\w+)\.DeviceID='([^']*)'\}\s+WHERE\s+ResultClass=(\w+)", RegexOptions.IgnoreCase)
            If associators.Success Then
                Dim deviceId As String = associators.Groups(2).Value
                Select Case associators.Groups(3).Value.ToLowerInvariant
                    Case "win32_diskpartition"
                        ' The partitions of a logical disk are the block devices mounted at its path.
                        For Each mount As String In File.ReadAllLines("/proc/mounts")
                            Dim fields As String() = mount.Split(" "c)
                            Dim name As String = Path.GetFileName(fields(0))
                            If fields(1) = deviceId AndAlso fields(0).StartsWith("/dev/") AndAlso Directory.Exists("/sys/class/block/" & name) Then
                                result.Add(NewObject("DeviceID", name))
                            End If
                        Next
                    Case "win32_diskdrive"
                        ' A partition's disk is the entry of /sys/block that holds it; a whole disk is its own.
                        For Each disk As String In Directory.GetDirectories("/sys/block")
                            If Path.GetFileName(disk) = deviceId OrElse Directory.Exists(Path.Combine(disk, deviceId)) Then
                                result.Add(NewObject("SerialNumber", ReadValue(Path.Combine(disk, "serial"), Path.Combine(disk, "device/serial"))))
                                Exit For
                            End If
                        Next
                    Case Else
                        Throw New NotSupportedException(Query)
                End Select
            Else
                Select Case Regex.Match(Query, "FROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value.ToLowerInvariant
                    Case "win32_bios"
                        result.Add(NewObject("SerialNumber", ReadValue("/sys/class/dmi/id/product_serial")))
                    Case "win32_baseboard"
                        result.Add(NewObject("SerialNumber", ReadValue("/sys/class/dmi/id/board_serial")))
                    Case Else
                        Throw New NotSupportedException(Query)
                End Select
            End If
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Function NewObject(ByVal name As String, ByVal value As Object) As ManagementObject
            Dim mo As New ManagementObject
            mo.Properties(name) = value
            Return mo
        End Function

        ''' <summary>
        ''' The trimmed text of the first of these files that can be read, or empty.
        ''' </summary>
        Private Shared Function ReadValue(ByVal ParamArray files As String()) As String
            For Each f As String In files
                Try
                    Return File.ReadAllText(f).Trim()
                Catch
                End Try
            Next
            Return ""
        End Function
    End Class
End Namespace
