' A plain stand-in for regedit.exe, Windows' registry editor, which Driver Filters starts when a row
' is activated. It is not a registry editor: like the real one at its start, it reads LastKey from
' the Regedit applet key and says which key it opens.
Module Regedit
    Sub Main()
        Dim AppletKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Applets\Regedit")
        Dim LastKey As String = "My Computer"

        If AppletKey IsNot Nothing Then
            LastKey = CStr(AppletKey.GetValue("LastKey", LastKey))
            AppletKey.Close()
        End If
        Console.WriteLine("regedit: opening " & LastKey)
    End Sub
End Module
