' Stand-in for Windows' WMI: only the members of System.Management.ManagementObject that
' HardwareInfo calls. WMI is a Windows host service; off Windows this answers the query
' "win32_logicaldisk.deviceid='X:'" for "VolumeSerialNumber" with the file-system id of the
' volume that X names (under Mono the drive is "/"), read from this machine with statvfs.

Option Explicit On

Namespace System.Management

    ''' <summary>
    ''' WMI-Objekt eines Laufwerks (Stand-in)
    ''' </summary>
    Public Class ManagementObject

        'Offset von f_fsid in struct statvfs (64-Bit Linux)
        Private Const FSID_OFFSET As Integer = 64

        Private path As String
        Private volumeSerialNumber As String

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function statvfs(ByVal path As String, <Out()> ByVal buffer() As Byte) As Integer
        End Function

        ''' <summary>
        ''' WMI-Objekt zu einem Pfad anlegen
        ''' </summary>
        ''' <param name="path">z.B. win32_logicaldisk.deviceid='C:'</param>
        Public Sub New(ByVal path As String)
            Me.path = path
        End Sub

        ''' <summary>
        ''' Daten des Objekts lesen
        ''' </summary>
        ''' <remarks>Ein Laufwerk, das es nicht gibt, löst eine Ausnahme aus.</remarks>
        Public Sub [Get]()
            Dim start As Integer = path.IndexOf("deviceid='", StringComparison.OrdinalIgnoreCase) + "deviceid='".Length
            Dim drive As String = path.Substring(start, path.IndexOf(":'", start) - start)

            Dim buffer(255) As Byte
            If statvfs(drive, buffer) <> 0 Then
                Throw New Exception("Not found: " & path)
            End If

            volumeSerialNumber = BitConverter.ToUInt64(buffer, FSID_OFFSET).ToString("X8")
        End Sub

        ''' <summary>
        ''' Eigenschaft des Objekts abfragen (nur VolumeSerialNumber)
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                If Not propertyName.Equals("VolumeSerialNumber", StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception("Not found: " & propertyName)
                End If
                Return volumeSerialNumber
            End Get
        End Property

    End Class

End Namespace
