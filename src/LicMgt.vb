Namespace LicMgt
    ''' <summary>
    ''' This machine's fingerprint: its name and its network adapters' physical addresses, hashed to
    ''' 32 hex digits written in groups of four joined by '-'. It stays the same across runs on one machine.
    ''' </summary>
    Public Class Fingerprint
        Public Shared Function Value() As String
            Dim macs As New List(Of String)
            For Each iface As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                Dim mac As String = iface.GetPhysicalAddress.ToString
                If mac.Trim("0"c) <> "" Then macs.Add(mac)
            Next
            macs.Sort()

            Using md5Hasher As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Dim data As Byte() = md5Hasher.ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.MachineName & "|" & String.Join(",", macs)))
                Dim hex As String = BitConverter.ToString(data).Replace("-", "")
                Dim groups As New List(Of String)
                For i As Integer = 0 To hex.Length - 1 Step 4
                    groups.Add(hex.Substring(i, 4))
                Next
                Return String.Join("-", groups)
            End Using
        End Function
    End Class
End Namespace
