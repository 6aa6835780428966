' Builds identity strings for a USB drive and for the current computer, and hashes them with
' SHA-256 into 32-byte values. Each text is a fixed versioned prefix followed by normalized parts
' joined with "|". The parts come from WMI queries and the registry. Every lookup helper swallows
' errors and returns an empty string, which NormalizePart turns into "-", so a missing source
' still yields a hash, just a different one. The computer text includes the user's domain and
' name, so the same machine gives a different value for each user.
Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace Services
    Public NotInheritable Class UsbHardwareIdentityService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The text is hashed as UTF-8, so a change in any single part, even "-" versus a real
        ''' serial, gives a completely different result.
        ''' </summary>
        Public Shared Function GetUsbHardwareIdentityBytes(usbRootPath As String) As Byte()
            Dim text = GetUsbHardwareIdentityText(usbRootPath)

            Using hasher = SHA256.Create()
                Return hasher.ComputeHash(Encoding.UTF8.GetBytes(text))
            End Using
        End Function

        ''' <summary>
        ''' The path and drive readiness are checked first and throw on failure; only the two WMI
        ''' lookups below fail quietly.
        ''' </summary>
        Public Shared Function GetUsbHardwareIdentityText(usbRootPath As String) As String
            If String.IsNullOrWhiteSpace(usbRootPath) Then
                Throw New ArgumentException("USB-Pfad darf nicht leer sein.", NameOf(usbRootPath))
            End If

            Dim root = Path.GetPathRoot(usbRootPath)

            If String.IsNullOrWhiteSpace(root) Then
                Throw New ArgumentException("USB-Pfad konnte keinem Laufwerk zugeordnet werden.", NameOf(usbRootPath))
            End If

            ' For a root of "E:\" this gives "E:", the form Win32_LogicalDisk uses for DeviceID.
            Dim driveLetter = root.TrimEnd("\"c)

            If String.IsNullOrWhiteSpace(driveLetter) Then
                Throw New ArgumentException("Laufwerksbuchstabe konnte nicht ermittelt werden.", NameOf(usbRootPath))
            End If

            Dim driveInfo = New DriveInfo(root)

            ' A drive that is not ready raises IOException instead of producing an identity built
            ' from empty parts.
            If Not driveInfo.IsReady Then
                Throw New IOException("USB-Laufwerk ist nicht bereit.")
            End If

            Dim volumeSerial = GetVolumeSerialNumber(driveLetter)
            Dim pnpDeviceId = GetPnpDeviceIdForDrive(driveLetter)

            ' Example: serial "1a2b3c4d" and an empty PnP id give the prefix followed by
            ' "|1A2B3C4D|-".
            Dim parts = New String() {
                "HEIMDALL_USB_HW_ID_V1",
                NormalizePart(volumeSerial),
                NormalizePart(pnpDeviceId)
            }

            Return String.Join("|", parts)
        End Function

        Private Shared Function GetVolumeSerialNumber(driveLetterWithoutSlash As String) As String
            Try
                ' Backslashes and single quotes are escaped so the value fits inside the quoted
                ' WQL literal.
                Dim escapedDrive = driveLetterWithoutSlash.Replace("\", "\\").Replace("'", "\'")

                Using searcher = New ManagementObjectSearcher("SELECT VolumeSerialNumber FROM Win32_LogicalDisk WHERE DeviceID='" & escapedDrive & "'")
                    ' The first non-null serial is returned; an empty result set or any exception
                    ' falls through to an empty string.
                    For Each managementObject As ManagementObject In searcher.Get()
                        Dim value = managementObject("VolumeSerialNumber")

                        If value IsNot Nothing Then
                            Return Convert.ToString(value)
                        End If
                    Next
                End Using
            Catch
            End Try

            Return String.Empty
        End Function

        Private Shared Function GetPnpDeviceIdForDrive(driveLetterWithoutSlash As String) As String
            Try
                Dim escapedDrive = driveLetterWithoutSlash.Replace("\", "\\").Replace("'", "\'")

                ' Walks from the logical disk to its partition, then from the partition to the
                ' physical disk, and returns the first non-null disk PNPDeviceID found.
                Using logicalDiskSearcher = New ManagementObjectSearcher("ASSOCIATORS OF {Win32_LogicalDisk.DeviceID='" & escapedDrive & "'} WHERE AssocClass=Win32_LogicalDiskToPartition")
                    For Each partitionObject As ManagementObject In logicalDiskSearcher.Get()
                        ' Partition DeviceIDs are escaped for backslashes before being placed in
                        ' the quoted literal.
                        Using diskSearcher = New ManagementObjectSearcher("ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" & Convert.ToString(partitionObject("DeviceID")).Replace("\", "\\") & "'} WHERE AssocClass=Win32_DiskDriveToDiskPartition")
                            For Each diskObject As ManagementObject In diskSearcher.Get()
                                Dim value = diskObject("PNPDeviceID")

                                If value IsNot Nothing Then
                                    Return Convert.ToString(value)
                                End If
                            Next
                        End Using
                    Next
                End Using
            Catch
            End Try

            Return String.Empty
        End Function

        Public Shared Function GetComputerHardwareIdentityBytes() As Byte()
            Dim text = GetComputerHardwareIdentityText()

            Using hasher = SHA256.Create()
                Return hasher.ComputeHash(Encoding.UTF8.GetBytes(text))
            End Using
        End Function

        ''' <summary>
        ''' Each hardware value comes from a helper that returns empty on failure, so the text
        ''' always has eight parts.
        ''' </summary>
        Public Shared Function GetComputerHardwareIdentityText() As String
            Dim machineGuid = GetWindowsMachineGuid()
            Dim baseBoardSerial = GetWmiValue("Win32_BaseBoard", "SerialNumber")
            Dim biosSerial = GetWmiValue("Win32_BIOS", "SerialNumber")
            Dim processorId = GetWmiValue("Win32_Processor", "ProcessorId")

            Dim parts = New String() {
                "HEIMDALL_COMPUTER_HW_ID_V1",
                NormalizePart(Environment.UserDomainName),
                NormalizePart(Environment.UserName),
                NormalizePart(Environment.MachineName),
                NormalizePart(machineGuid),
                NormalizePart(baseBoardSerial),
                NormalizePart(biosSerial),
                NormalizePart(processorId)
            }

            Return String.Join("|", parts)
        End Function

        Private Shared Function GetWindowsMachineGuid() As String
            Try
                ' Reads MachineGuid under HKLM; a missing key or value, or any access error,
                ' yields an empty string.
                Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                    If key IsNot Nothing Then
                        Dim value = key.GetValue("MachineGuid")

                        If value IsNot Nothing Then
                            Return Convert.ToString(value)
                        End If
                    End If
                End Using
            Catch
            End Try

            Return String.Empty
        End Function

        Private Shared Function GetWmiValue(className As String, propertyName As String) As String
            Try
                ' The class and property names are concatenated into the query. When several
                ' instances exist, for example multiple processors, the first instance with a
                ' non-null value is used.
                Using searcher = New ManagementObjectSearcher("SELECT " & propertyName & " FROM " & className)
                    For Each managementObject As ManagementObject In searcher.Get()
                        Dim value = managementObject(propertyName)

                        If value IsNot Nothing Then
                            Return Convert.ToString(value)
                        End If
                    Next
                End Using
            Catch
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Null or whitespace-only input becomes "-", so no part is ever empty. Otherwise " ab12 "
        ''' becomes "AB12", which makes the identity insensitive to case and padding.
        ''' </summary>
        Private Shared Function NormalizePart(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return "-"
            End If

            Return value.Trim().ToUpperInvariant()
        End Function

    End Class
End Namespace
