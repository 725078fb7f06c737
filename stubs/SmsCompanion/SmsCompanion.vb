' Stand-in for the companion SMS app: writes the settings, contact records and notification files
' that the Today item reads, under the same names and in the same layout.
Module SmsCompanion
    ReadOnly TempFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ESSTemp")

    Function Main(ByVal args() As String) As Integer
        Directory.CreateDirectory(TempFolder)
        If args.Length = 6 AndAlso args(0) = "settings" Then
            Dim appPath As String = args(1)
            If Not appPath.EndsWith(Path.DirectorySeparatorChar) Then appPath &= Path.DirectorySeparatorChar
            Directory.CreateDirectory(appPath)
            Dim rekey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\EZSSMS")
            rekey.SetValue("AppPath", appPath)
            rekey.SetValue("Title", args(2))
            rekey.SetValue("Message", args(3))
            rekey.SetValue("Image", args(4))
            rekey.SetValue("TextColor", args(5))
            rekey.Close()
            Signal("RefreshDfault")
        ElseIf (args.Length = 4 OrElse args.Length = 5) AndAlso args(0) = "contact" Then
            Dim fields(11) As String
            fields(1) = args(1)
            fields(11) = args(2)
            fields(6) = args(3)
            fields(5) = If(args.Length = 5, args(4), "")
            Dim rekey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\EZSSMS")
            Dim record As String = ESSTSNor.SSMS.Encryption.EncryptorDecryptor.EncryptDecrypt(String.Join("!@#", fields))
            File.AppendAllText(rekey.GetValue("AppPath") & "HContactv2.dat", record & Environment.NewLine)
            rekey.Close()
            Signal("Refresh")
        ElseIf args.Length = 2 AndAlso args(0) = "notify" Then
            Signal(args(1))
        Else
            Console.WriteLine("usage: SmsCompanion.exe settings APPPATH TITLE MESSAGE IMAGE TEXTCOLOR")
            Console.WriteLine("       SmsCompanion.exe contact KEY TITLE MESSAGE [PICTURE]")
            Console.WriteLine("       SmsCompanion.exe notify KEY")
            Return 1
        End If
        Return 0
    End Function

    Sub Signal(ByVal name As String)
        File.WriteAllText(Path.Combine(TempFolder, name & ".dat"), "")
    End Sub
End Module
