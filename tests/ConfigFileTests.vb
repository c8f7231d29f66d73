''' <summary>
''' Tests of ConfigFile, called as a caller would. Each test works in its own temporary folder,
''' and the ConfigFolder app setting is written into the test host's own config file.
''' </summary>
Public Class ConfigFileTests
    Implements IDisposable

    Private ReadOnly _Temp As String = Directory.CreateTempSubdirectory("SoConfigFile").FullName
    Private ReadOnly _Config As New ConfigFile()

    ''' <summary>
    ''' Removes the ConfigFolder setting before the folder is deleted, so a later test does not pick
    ''' up a setting that points at a path which no longer exists.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SetConfigFolder(Nothing)
        Directory.Delete(_Temp, True)
    End Sub

    ''' <summary>
    ''' Rewrites the test host's own exe config, then refreshes appSettings; without RefreshSection,
    ''' ConfigurationManager.AppSettings would keep serving the value it had already cached. Passing
    ''' Nothing only removes the key.
    ''' </summary>
    Private Shared Sub SetConfigFolder(value As String)
        Dim exeConfig As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        exeConfig.AppSettings.Settings.Remove("ConfigFolder")
        If value IsNot Nothing Then exeConfig.AppSettings.Settings.Add("ConfigFolder", value)
        exeConfig.Save()
        ConfigurationManager.RefreshSection("appSettings")
    End Sub

    ''' <summary>
    ''' The file "missing.xml" is never created in the fresh temp folder, so the given xml is always
    ''' the document that gets loaded.
    ''' </summary>
    Private Function LoadXml(xml As String) As ConfigFile
        _Config.Load(Path.Combine(_Temp, "missing.xml"), xml)
        Return _Config
    End Function

    <Fact>
    Public Sub Load_ReadsFileOrFallsBackToDefault()
        Dim file As String = Path.Combine(_Temp, "a.xml")
        System.IO.File.WriteAllText(file, "<config><name>file</name></config>")
        ' The file exists, so its content wins over the default text.
        _Config.Load(file, "<config><name>default</name></config>")
        Assert.Equal("file", _Config.GetString("name", Nothing))

        _Config.Load(Path.Combine(_Temp, "none.xml"), "<config><name>default</name></config>")
        Assert.Equal("default", _Config.GetString("name", Nothing))

        ' With no file and no default, the document is an empty config root.
        _Config.Load(Path.Combine(_Temp, "none.xml"), Nothing)
        Assert.Equal("<config></config>", _Config.GetNode(Nothing).OuterXml)
        System.IO.File.WriteAllText(file, "<config><broken>")
        ' A malformed existing file throws rather than falling back to the default.
        Assert.Throws(Of Xml.XmlException)(Sub() _Config.Load(file, "<config/>"))
        ' After the failed load, Save also throws XmlException, and the next assertion shows that
        ' the broken file was left unchanged.
        Assert.Throws(Of Xml.XmlException)(Sub() _Config.Save(Nothing))
        Assert.Equal("<config><broken>", System.IO.File.ReadAllText(file))

        ' A malformed default also throws when the file is missing.
        Assert.Throws(Of Xml.XmlException)(Sub() _Config.Load(Path.Combine(_Temp, "none.xml"), "<config>"))
    End Sub

    <Fact>
    Public Sub Save_WritesToLoadedOrGivenPath()
        Dim loaded As String = Path.Combine(_Temp, "loaded.xml")
        Dim other As String = Path.Combine(_Temp, "other.xml")
        ' Save before any Load neither throws nor writes a file.
        _Config.Save(loaded)
        Assert.False(System.IO.File.Exists(loaded))

        _Config.Load(loaded, "<config><n>1</n></config>")
        _Config.Save(Nothing)
        Assert.Contains("<n>1</n>", System.IO.File.ReadAllText(loaded))

        ' Saving to a given path redirects later Save(Nothing) calls to it. n=2 lands in other.xml
        ' while loaded.xml keeps n=1.
        _Config.Save(other)
        _Config.SetInteger("n", 2)
        _Config.Save(Nothing)
        Assert.Contains("<n>2</n>", System.IO.File.ReadAllText(other))
        Assert.Contains("<n>1</n>", System.IO.File.ReadAllText(loaded))
    End Sub

    <Fact>
    Public Sub LoadCommon_UnderConfigFolder_CreatesFoldersLoadsAndSaves()
        Dim base As String = Path.Combine(_Temp, "base")
        SetConfigFolder(base)
        ' The two-argument call creates the missing folders; the file is then saved at
        ' ConfigFolder/App/app.xml.
        _Config.LoadCommon("App", "app.xml")
        _Config.SetString("name", "saved")
        _Config.Save(Nothing)
        Assert.True(System.IO.File.Exists(Path.Combine(base, "App", "app.xml")))

        Dim other As New ConfigFile()
        ' A second instance reads the saved value instead of its default, which shows that the
        ' file really persisted.
        other.LoadCommon("App", "app.xml", False, "<config><name>default</name></config>")
        Assert.Equal("saved", other.GetString("name", Nothing))
    End Sub

    <Fact>
    Public Sub LoadCommon_WithoutCreateMissingFolder_CreatesNothingAndReadsDefault()
        Dim base As String = Path.Combine(_Temp, "base")
        SetConfigFolder(base)
        ' With False and a missing file, the default is read and not even the base folder is made.
        _Config.LoadCommon("App", "app.xml", False, "<config><name>default</name></config>")
        Assert.Equal("default", _Config.GetString("name", Nothing))
        Assert.False(Directory.Exists(base))
    End Sub

    <Fact>
    Public Sub LoadCommon_WithoutConfigFolder_CreatesFolderUnderCommonBase()
        ' An absolute folder replaces the CommonApplicationData base in Path.Combine, so the
        ' machine's real CommonApplicationData is left alone.
        Dim folder As String = Path.Combine(_Temp, "App")
        _Config.LoadCommon(folder, "app.xml", True, "<config><name>default</name></config>")
        Assert.True(Directory.Exists(folder))
        Assert.Equal("default", _Config.GetString("name", Nothing))
    End Sub

    <Fact>
    Public Sub LoadCommon_FolderThatCannotBeCreated_Throws()
        Dim blocker As String = Path.Combine(_Temp, "file")
        ' A plain file sits where the base folder should go, so creating the folder fails.
        System.IO.File.WriteAllText(blocker, "")
        SetConfigFolder(blocker)
        ' When the ConfigFolder base itself cannot be made, the message quotes the appSettings
        ' line to change.
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() _Config.LoadCommon("App", "app.xml"))
        Assert.Contains("<add key=""ConfigFolder"" value=""" & blocker & """/>", ex.Message)

        SetConfigFolder(_Temp)
        ' Here the base exists and only the "file" subfolder collides, so the message names just
        ' that path, with no appSettings line.
        ex = Assert.Throws(Of ApplicationException)(Sub() _Config.LoadCommon("file", "app.xml"))
        Assert.Equal("Unable to create folder for configuration file at """ & blocker & """", ex.Message)
    End Sub

    <Fact>
    Public Sub GetString_SetString_CreateAndReplaceNodes()
        Dim config As ConfigFile = LoadXml("<config><db><server><old/></server></db></config>")
        Assert.Equal("fallback", config.GetString("db/name", "fallback"))
        ' Every missing element on the path (app, then db) is created.
        config.SetString("app/db/name", "main")
        Assert.Equal("main", config.GetString("app/db/name", Nothing))
        ' Setting text on an element replaces its children, so <old/> disappears.
        config.SetString("db/server", "host")
        Assert.Equal("<server>host</server>", config.GetNode("db/server").OuterXml)
    End Sub

    <Fact>
    Public Sub GetNode_ReturnsRootForNothingAndNothingForMissing()
        Dim config As ConfigFile = LoadXml("<config><a/></config>")
        Assert.Equal("config", config.GetNode(Nothing).Name)
        Assert.Equal("a", config.GetNode("a").Name)
        Assert.Null(config.GetNode("b"))
    End Sub

    <Fact>
    Public Sub GetBoolean_SetBoolean()
        ' "yes", "True", "1" and "On" all read as true and "no" reads as false. The empty <g/>
        ' falls back to the default, just as a missing element does.
        Dim config As ConfigFile = LoadXml("<config><a>yes</a><b>True</b><c>1</c><d>On</d><e>no</e><g/></config>")
        For Each name As String In {"a", "b", "c", "d"}
            Assert.True(config.GetBoolean(name, False))
        Next
        Assert.False(config.GetBoolean("e", True))
        Assert.True(config.GetBoolean("g", True))
        Assert.True(config.GetBoolean("missing", True))
        config.SetBoolean("new/flag", True)
        Assert.True(config.GetBoolean("new/flag", False))
    End Sub

    <Fact>
    Public Sub GetInteger_SetInteger()
        ' Values that do not parse as Integer fall back to the default 7: text, a decimal,
        ' 99999999999 (above Int32.MaxValue 2147483647) and an empty element.
        Dim config As ConfigFile = LoadXml("<config><a>42</a><b>x</b><c>4.5</c><d>99999999999</d><e/></config>")
        Assert.Equal(42, config.GetInteger("a", 7))
        For Each name As String In {"b", "c", "d", "e", "missing"}
            Assert.Equal(7, config.GetInteger(name, 7))
        Next
        config.SetInteger("new/count", -3)
        Assert.Equal(-3, config.GetInteger("new/count", 7))
    End Sub

    <Fact>
    Public Sub Instance_ReturnsOneSharedObject()
        Assert.Same(ConfigFile.Instance(), ConfigFile.Instance())
        Assert.NotSame(ConfigFile.Instance(), _Config)
    End Sub

    <Fact>
    Public Sub Calls_BeforeLoad_Throw()
        ' Before Load, getters and setters alike throw ApplicationException with this message.
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() _Config.GetString("a", ""))
        Assert.Equal("Configuration file not loaded.", ex.Message)
        Assert.Throws(Of ApplicationException)(Sub() _Config.SetInteger("a", 1))
    End Sub
End Class
