''' <summary>
''' The library's example: loads Example/example.xml under the ConfigFolder of App.config, reads a
''' string, a boolean and an integer, counts this run and saves, so each run shows what the last saved.
''' </summary>
Module Program
    Sub Main()
        Dim config As ConfigFile = ConfigFile.Instance()
        config.LoadCommon("Example", "example.xml", True, "<config><user>nobody</user><verbose>no</verbose></config>")

        Dim user As String = config.GetString("user", "nobody")
        Dim verbose As Boolean = config.GetBoolean("verbose", False)
        Dim runs As Integer = config.GetInteger("stats/runs", 0)
        Console.WriteLine("user: " & user & ", verbose: " & verbose & ", runs before: " & runs)

        config.SetString("user", Environment.UserName)
        config.SetBoolean("verbose", Not verbose)
        config.SetInteger("stats/runs", runs + 1)
        config.Save(Nothing)
        Console.WriteLine("saved to " & System.IO.Path.Combine(
            System.Configuration.ConfigurationManager.AppSettings("ConfigFolder"), "Example", "example.xml"))
    End Sub
End Module
