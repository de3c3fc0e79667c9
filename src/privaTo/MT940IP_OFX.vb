' Builds a hardware fingerprint from WMI queries and hashes strings with HMAC-MD5. PKStartV2 calls
' the motherboard, processor and volume readers and joins their results with "^", and PKFunction
' turns any key and value into a hex digest. For the exceptions it catches, each reader returns
' its own fallback text instead of throwing, so the joined string can still form when a query
' fails. PKStartV2 does not use the BIOS and MAC readers.
Imports System.Management
Imports System.Security.Cryptography

Namespace privaTo
Module MT940IP_OFX

    '-- HMACMD5 HASH-ALGO PADDING --'
    Public Function PKStartV2() As String
        ' The order is board, processor, volume, giving for example "B1^P1^V1". Changing the order
        ' or the separator changes every string derived from it.
        Return Join({GetMotherBoardID.ToString.Trim,
                     GetProcessorId().ToString.Trim,
                     GetVolumeSerial().ToString.Trim}, "^")
    End Function
    Public Function PKFunction(ByVal Key As String, ByVal Value As String) As String
        ' Key and value are both encoded as ASCII, so characters outside ASCII become "?" and
        ' different inputs can give the same bytes.
        Dim hmac As HMACMD5 = New HMACMD5(New System.Text.ASCIIEncoding().GetBytes(Key))
        Dim bytes() As Byte = New System.Text.ASCIIEncoding().GetBytes(Value)
        Dim computeHashByte() As Byte = hmac.ComputeHash(bytes)
        Dim strReader As String = ""
        ' MD5 yields 16 bytes, so the result is always 32 lowercase hex characters. PadLeft turns
        ' a byte such as 10 from "a" into "0a".
        For i As Integer = 0 To computeHashByte.Length - 1
            strReader += computeHashByte(i).ToString("x").PadLeft(2, "0"c)
        Next
        Return strReader
    End Function

    Friend Function GetProcessorId() As String
        Dim procId As String = String.Empty
        Try
            Dim objSelectQuery As New SelectQuery("Win32_processor")
            Dim objSearch As New ManagementObjectSearcher(objSelectQuery)
            Dim objProperty As ManagementObject
            ' With several processors, only the last one's ID is kept. With none, the result is an
            ' empty string.
            For Each objProperty In objSearch.Get()
                procId = objProperty("processorId").ToString()
            Next
            Return procId
        Catch ex As Exception
            Return "Un-Known PID"
        End Try
    End Function
    Friend Function GetBIOSId() As String
        Dim biosId As String = String.Empty
        Try
            Dim objSelectQuery As New SelectQuery("Win32_BIOS")
            Dim objSearch As New ManagementObjectSearcher(objSelectQuery)
            For Each objProperty As ManagementObject In objSearch.Get()
                biosId = objProperty("SerialNumber").ToString()
            Next
            ' The placeholder BIOS text is mapped to "Not-Filed".
            If biosId = "To be filled by O.E.M." Then Return "Not-Filed"
            Return biosId
        Catch ex As Exception
            Return "Un-Known BID"
        End Try
    End Function
    Friend Function GetMACAddress() As String
        Dim macId As String = String.Empty
        Try
            Dim objMC As New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim ObjMOC As ManagementObjectCollection = objMC.GetInstances()
            For Each objMO As ManagementObject In ObjMOC
                ' Only the first adapter with IPEnabled true supplies the address. Once macId is
                ' set, later adapters are skipped.
                If String.IsNullOrEmpty(macId) Then
                    If CBool(objMO("IPEnabled")) = True Then
                        macId = objMO("MacAddress").ToString()
                    End If
                    objMO.Dispose()
                End If
                macId = macId.Replace(":", String.Empty)
            Next
            If macId = "To be filled by O.E.M." Then Return "Not-Filed"
            Return macId
        Catch ex As System.ArgumentNullException
            Return "Un-Known MAddr"
        Catch ex As System.ArgumentException
            Return "Un-Known MAddr"
        End Try
    End Function
    Friend Function GetVolumeSerial(Optional ByVal strDriveLetter As String =
                                            "C") As String
        Dim disk As ManagementObject
        Dim Volume As String
        Try
            ' With the default letter, this builds the path win32_logicaldisk.deviceid="C:".
            disk = New ManagementObject(
               String.Format("win32_logicaldisk.deviceid=""{0}:""",
                             strDriveLetter))
            disk.[Get]()
            Volume = disk("VolumeSerialNumber").ToString
            If Volume = "To be filled by O.E.M." Then
                Return disk("Model").ToString
            End If
        Catch ex As System.ArgumentNullException
            Return "Un-Known VolSer"
        Catch ex As System.FormatException
            Return "Un-Known VolSer"
        End Try
        Return Volume
    End Function

    Friend Function GetMotherBoardID() As String
        Dim uuid As String = String.Empty
        Try
            Dim selectQuery As New SelectQuery("Win32_BaseBoard")
            Dim objectSearch As New ManagementObjectSearcher(selectQuery)
            Dim ObjectCollection As ManagementObjectCollection = objectSearch.Get()
            For Each tempObject As ManagementObject In ObjectCollection
                uuid = tempObject("SerialNumber").ToString
                ' When the board reports this placeholder serial, its model is used instead. With
                ' several boards, the last one wins.
                If uuid = "Base Board Serial Number" Then
                    uuid = tempObject("Model").ToString()
                End If
            Next
        Catch ex As Exception
            Return "Un-Known MID"
        End Try

        Return uuid
    End Function

End Module
End Namespace
