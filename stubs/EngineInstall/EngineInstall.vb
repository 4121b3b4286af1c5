' Stand-in for the speech engine's install, which this machine lacks. Sets up, below a given folder:
' the engine folder with DTtts5.dll and vc1.dic placeholders dated before the site's index lines;
' the engine's voice token DTalker_Takashi and an English voice token under
' HKLM\SOFTWARE\Microsoft\Speech\Voices\Tokens (replacing any there); and the engine's token as the
' default voice. Mono keeps the registry in files: point MONO_REGISTRY_PATH and HOME at temp folders.
' Usage: EngineInstall.exe FOLDER
Public Module EngineInstall

    Public Const EngineVendor As String = "Create System Development Co, Ltd."
    Const TokensKey As String = "SOFTWARE\Microsoft\Speech\Voices\Tokens"

    Sub Main(ByVal args() As String)
        Console.WriteLine(Setup(args(0)))
    End Sub

    ' Returns the engine folder.
    Public Function Setup(ByVal folder As String) As String
        Dim engineFolder As String = Path.Combine(folder, "engine")
        Directory.CreateDirectory(engineFolder)
        For Each fileName As String In {"DTtts5.dll", "vc1.dic"}
            File.WriteAllText(Path.Combine(engineFolder, fileName), "placeholder")
            File.SetLastWriteTime(Path.Combine(engineFolder, fileName), New DateTime(2020, 1, 1))
        Next
        Registry.LocalMachine.DeleteSubKeyTree(TokensKey, False)
        AddVoice("MSAnna", "", "Microsoft Anna", "Microsoft", "409")
        Dim engineTokenId As String = AddVoice("DTalker_Takashi", engineFolder & "\vc1.dic", "たかし", EngineVendor, "411")
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Speech\Voices")
            key.SetValue("DefaultTokenId", engineTokenId)
        End Using
        Return engineFolder
    End Function

    Private Function AddVoice(ByVal token As String, ByVal voiceData As String, ByVal name As String, ByVal vendor As String, ByVal language As String) As String
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(TokensKey & "\" & token)
            key.SetValue("VoiceData", voiceData)
            Using attributes As RegistryKey = key.CreateSubKey("Attributes")
                attributes.SetValue("Name", name)
                attributes.SetValue("Vendor", vendor)
                attributes.SetValue("Language", language)
            End Using
            Return key.Name
        End Using
    End Function

End Module
