Imports System
Imports System.Xml
''' <summary>
''' A wrapper class for XML configuration files.
''' </summary>
''' <remarks>
''' New members should be added to this class for specific configuration files employed by a project.
''' Rather than allow direct access to underlying implementation classes of configuration files, these members should provide default values and throw exceptions if the
''' configuration file is not found.
''' Deployment steps for the project should include the distribution of 
''' default configuration files.
''' </remarks>
Public Class ConfigFile
    ''' <summary>
    ''' The shared field is created when SingletonCreator is first used, so Instance always returns
    ''' the same object. New stays public, so other instances with their own documents can still be
    ''' made.
    ''' </summary>
    Friend Class SingletonCreator
        Public Shared instance As New ConfigFile()
    End Class

    Public Shared Function Instance() As ConfigFile
        Return SingletonCreator.instance
    End Function

    Public Sub New()

    End Sub

    

    Private _XmlDoc As XmlDocument = Nothing
    Private _PathName As String

    ''' <summary>
    ''' Loads xml configuration data to use with the class.
    ''' </summary>
    ''' <param name="pathName">The file containing xml configuration data</param>
    Public Sub Load(pathName As String, defaultXml As String)
        _XmlDoc = New XmlDocument
        _PathName = pathName
        ' Only a file that isn't there falls back to default content. _PathName is still kept, so a
        ' later Save(Nothing) writes to the original path. An existing file that is malformed or
        ' can't be read throws, so that no later Save replaces it with defaults. A malformed
        ' defaultXml makes LoadXml throw out of the Catch.
        Try
            _XmlDoc.Load(_PathName)
        Catch ex As Exception When Not System.IO.File.Exists(_PathName)

            If Not String.IsNullOrEmpty(defaultXml) Then
                _XmlDoc.LoadXml(defaultXml)
            Else
                _XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no"" ?><config></config>")
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Saves the xml contents to the target file.
    ''' </summary>
    ''' <param name="pathName">The file to containing xml configuration data. Passing nothing will save to the previously loaded file.</param>
    ''' <remarks>
    ''' The target folder must pre-existing. The file must not be locked.
    ''' </remarks>
    Public Sub Save(pathName As String)
        ' Passing Nothing or an empty string keeps the last path. Before any Load, the Save call
        ' does nothing.
        If Not String.IsNullOrEmpty(pathName) Then
            _PathName = pathName
        End If
        If Not _XmlDoc Is Nothing Then
            _XmlDoc.Save(_PathName)
        End If
    End Sub


    ''' <summary>
    ''' Loads xml configuration data to use with the class.
    ''' </summary>
    ''' <param name="folder">Sub Folder of CommonApplicationData in which to locate config file.</param>
    ''' <param name="file">Config file name (e.g. something.xml)</param>
    ''' <param name="createMissingFolder">If True, will create the specified folder if it doesn't exist.</param>
    
    Public Sub LoadCommon(folder As String, file As String, createMissingFolder As Boolean, defaultXml As String)
        Dim configFolder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), folder)
        ' A ConfigFolder app setting replaces CommonApplicationData as the base, and folder is
        ' still appended. For example, ConfigFolder "D:\cfg" with folder "App" gives "D:\cfg\App".
        If Not System.Configuration.ConfigurationManager.AppSettings("ConfigFolder") Is Nothing Then
            Dim specifiedFolder As String = System.Configuration.ConfigurationManager.AppSettings("ConfigFolder")
            If Not System.IO.Directory.Exists(specifiedFolder) And createMissingFolder = True Then
                Try
                    System.IO.Directory.CreateDirectory(specifiedFolder)
                Catch ex As Exception
                    Throw New ApplicationException("Folder for configuration file is missing and cannot be created. Please check that the following entry in the application's exe.config points to a valid folder:" & vbCrLf &
                    vbCrLf &
                    "<appSettings>" & vbCrLf &
                    "   <add key=""ConfigFolder"" value=""" & specifiedFolder & """/>", ex)
                End Try
            End If
            configFolder = System.IO.Path.Combine(specifiedFolder, folder)
        End If
        'If folder is missing, create it if specified.
        If Not System.IO.Directory.Exists(configFolder) And createMissingFolder = True Then
            Try
                System.IO.Directory.CreateDirectory(configFolder)
            Catch ex As Exception
                Throw New ApplicationException("Unable to create folder for configuration file at """ & configFolder & """", ex)
            End Try
        End If
        Dim pathName As String = System.IO.Path.Combine(configFolder, file)
        ' The combined path is handed to Load, which applies the default-content fallback when the
        ' file is absent.
        Load(pathName, defaultXml)
    End Sub

    ''' <summary>
    ''' Loads xml configuration data to use with the class.
    ''' </summary>
    ''' <param name="folder">Sub Folder of CommonApplicationData in which to locate config file.</param>
    ''' <param name="file">Config file name (e.g. something.xml)</param>
    Public Sub LoadCommon(folder As String, file As String)
        LoadCommon(folder, file, True, Nothing)
    End Sub

    ''' <summary>
    ''' Load always assigns _XmlDoc, so this throws only when no Load or LoadCommon call has been
    ''' made on this instance.
    ''' </summary>
    Private Sub EnsureLoaded()
        If _XmlDoc Is Nothing Then
            Throw New ApplicationException("Configuration file not loaded.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the content of a node as a string.
    ''' </summary>
    ''' <param name="xpath">A node name for which to return the contents.</param>
    ''' <param name="defaultValue">A value to return if the node or attribute does not exist.</param>
    Public Function GetString(xpath As String, defaultValue As String) As String
        EnsureLoaded()
        ' The xpath is evaluated relative to the root element, so use "db/server" rather than
        ' "config/db/server".
        Dim myNode As XmlNode = _XmlDoc.DocumentElement.SelectSingleNode(xpath)
        If Not (myNode Is Nothing) Then
            Return myNode.InnerText
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Function used to automatically create nodes in the XML configuration that do not already exist.
    ''' </summary>
    Private Function CreatePathToNode(path As String) As XmlNode
        ' Each "/" segment is used directly as an element name, so the path should contain plain
        ' element names only. For example, "db/server" under an empty root creates
        ' <db><server/></db>. Existing segments reuse their first matching child.
        Dim parts As String() = path.Split("/"c)
        Dim currentNode As System.Xml.XmlNode = _XmlDoc.DocumentElement
        Dim newNode As System.Xml.XmlNode = Nothing
        For Each part As String In parts
            newNode = currentNode.SelectSingleNode(part)
            If newNode Is Nothing Then
                newNode = _XmlDoc.CreateElement(part)
                currentNode.AppendChild(newNode)
            End If
            currentNode = newNode
        Next
        Return newNode
    End Function

    ''' <summary>
    ''' Returns an Xml node
    ''' </summary>
    ''' <param name="xpath">Xml path leading to a node.</param>
    Public Function GetNode(xpath As String) As XmlNode
        EnsureLoaded()
        If xpath Is Nothing Then
            'If xpath is nothing, return the root node.
            Return _XmlDoc.DocumentElement
        Else
            Return _XmlDoc.DocumentElement.SelectSingleNode(xpath)
        End If

    End Function

    ''' <summary>
    ''' Sets the contents of a node as a string.
    ''' </summary>
    ''' <param name="xpath">A node name for which to set the contents.</param>
    ''' <param name="value">A value to set.</param>
    Public Sub SetString(xpath As String, value As String)
        EnsureLoaded()
        Dim myNode As XmlNode = _XmlDoc.DocumentElement.SelectSingleNode(xpath)
        'If node was not found, create a new node with the xpath.
        If (myNode Is Nothing) Then
            myNode = CreatePathToNode(xpath)
        End If
        ' InnerText replaces all existing child content of the node, including child elements.
        myNode.InnerText = value
    End Sub

    ''' <summary>
    ''' Returns the contents of a node as a boolean 
    ''' </summary>
    ''' <param name="xpath">A node name for which to return the contents.</param>
    ''' <param name="defaultValue">A value to return if the node or attribute does not exist</param>
    Public Function GetBoolean(xpath As String, defaultValue As Boolean) As Boolean
        EnsureLoaded()
        Dim myNode As XmlNode = _XmlDoc.DocumentElement.SelectSingleNode(xpath)
        If Not (myNode Is Nothing) Then
            ' An empty node falls through to defaultValue. Any other text outside YES/TRUE/1/ON,
            ' such as "no" or " ", returns False rather than the default.
            Dim boolValue As String = myNode.InnerText.ToUpper
            If boolValue.Length > 0 Then
                Select Case boolValue
                    Case "YES", "TRUE", "1", "ON"
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Sets the contents of a node as a boolean 
    ''' </summary>
    ''' <param name="xpath">A node name for which to set the contents.</param>
    ''' <param name="value">A boolean value to set to the node.</param>
    Public Sub SetBoolean(xpath As String, value As Boolean)
        ' Boolean.ToString writes "True" or "False". GetBoolean reads these back after
        ' upper-casing.
        SetString(xpath, value.ToString)
    End Sub

    ''' <summary>
    ''' Returns the contents of a node as an integer value.
    ''' </summary>
    ''' <param name="xpath">A node name for which to return the contents.</param>
    ''' <param name="defaultValue">A value to return if the node or attribute does not exist</param>
    Public Function GetInteger(xpath As String, defaultValue As Integer) As Int32
        EnsureLoaded()
        Dim myNode As XmlNode = _XmlDoc.DocumentElement.SelectSingleNode(xpath)
        If Not (myNode Is Nothing) Then
            Dim intValue As Int32
            Try
                ' Convert.ToInt32 throws on empty, non-numeric or out-of-range text, and each of
                ' these returns defaultValue. For example, "42" gives 42, while "4.5" and
                ' "99999999999" give the default.
                intValue = Convert.ToInt32(myNode.InnerText)
            Catch
                GoTo NodeDefaultValue
            End Try
            Return intValue
        End If
NodeDefaultValue:
        Return defaultValue
    End Function


    ''' <summary>
    ''' Sets an integer value to a xml node.
    ''' </summary>
    ''' <param name="xpath">A node name for which to set the contents.</param>
    ''' <param name="value">An integer value to set to the node.</param>
    Public Sub SetInteger(xpath As String, value As Integer)
        SetString(xpath, value.ToString)
    End Sub

End Class
