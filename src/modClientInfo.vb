Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' What the client tells the RENBEDOR server about itself: the machine ID, the operating system,
''' and texts encrypted for the server.
''' </summary>
Module modClientInfo

    ''' <summary>
    ''' The ID of this machine as numeric text: the first four bytes of the MD5 of its name, read as
    ''' an unsigned number. It stays the same as long as the machine keeps its name.
    ''' </summary>
    Public Function GetMachineID() As String
        Using md5Name As MD5 = MD5.Create()
            Return BitConverter.ToUInt32(md5Name.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName)), 0).ToString()
        End Using
    End Function

    ''' <summary>
    ''' Adds a Name/Inhalt row for each fact about this machine to the ClientInfo table.
    ''' </summary>
    Public Sub MakeOperatingSystemInformation(ByVal dtClientInfo As DataTable)
        dtClientInfo.Rows.Add("Betriebssystem", Environment.OSVersion.VersionString)
        dtClientInfo.Rows.Add("64Bit", Environment.Is64BitOperatingSystem.ToString())
        dtClientInfo.Rows.Add("Rechnername", Environment.MachineName)
        dtClientInfo.Rows.Add("Benutzer", Environment.UserName)
        dtClientInfo.Rows.Add("Prozessoren", Environment.ProcessorCount.ToString())
        dtClientInfo.Rows.Add("Laufzeitumgebung", Environment.Version.ToString())
        dtClientInfo.Rows.Add("Softwareversion", strSYSFSVLocalVersion)
    End Sub

    ''' <summary>
    ''' Encrypts strText for the server with AES under the SHA-256 of this machine's ID, which the
    ''' server receives in UpdateStart. The result is the random IV followed by the cipher text,
    ''' in Base64.
    ''' </summary>
    Public Function strClientInfoEncrypt(ByVal strText As String) As String
        Dim bytText As Byte() = Encoding.UTF8.GetBytes(If(strText, ""))

        Using aesClient As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
            aesClient.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(If(strSYSMachineID, "")))
            Using ctEncrypt As ICryptoTransform = aesClient.CreateEncryptor()
                Return Convert.ToBase64String(aesClient.IV.Concat(ctEncrypt.TransformFinalBlock(bytText, 0, bytText.Length)).ToArray())
            End Using
        End Using
    End Function
End Module
