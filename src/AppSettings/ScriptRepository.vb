' Stores FTDI MPSSE scripts and a few settings in one XML file in the user's application data
' folder. The root Settings element holds the SpiHex and DeviceWorkingMode attributes and one item
' element per script. Each item has name and mode attributes and an ordered list of script
' children, one per SPI or I2C command; SpiToXml or I2cToXml write them and ReadSpiScript or
' ReadI2cScript read them back. Every method loads the file, changes it and saves it before
' returning, so nothing is cached between calls and the file must already exist with a Settings
' root. Adding, removing or renaming a whole script raises the shared ModeChanged event, while
' edits to the commands inside one script raise the instance ScriptChanged event.
Imports Raltarex
Imports System.IO
Imports System.Xml
Imports System.Linq
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports System.Text
Imports Raltarex.Ftdi

Namespace Global.AppSettings
Partial Friend Class ScriptRepository

    ''' <summary>
    ''' Every method reads and writes this one path. Because each call reloads the file, a change
    ''' saved by one method is seen by the next call without any refresh.
    ''' </summary>
    Friend Shared ReadOnly ScriptFile As FileInfo = New FileInfo( _
                Path.Combine( _
                My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, _
                    "FTDI via MPSSE HHh.xml"))

    ''' <summary>
    ''' Raised with the mode and title of the one script whose command list was edited, so listeners
    ''' can reload just that script.
    ''' </summary>
    Friend Delegate Sub ScriptChangedHandler(ByVal mode As MpsseBase.DeviceWorkingMode, ByVal title As String)
    ''' <summary>
    ''' Raised with the mode whose list of scripts gained, lost or renamed an entry, so listeners
    ''' can refresh that mode's titles.
    ''' </summary>
    Friend Delegate Sub ModeChangedHandler(ByVal mode As MpsseBase.DeviceWorkingMode)

    ''' <summary>
    ''' Shared, so any subscriber hears changes made through the shared add, remove and rename
    ''' methods. ImportScripts and the settings setters do not raise it.
    ''' </summary>
    Friend Shared Event ModeChanged As ModeChangedHandler
    ''' <summary>
    ''' Instance event, raised only by the instance methods that edit the commands inside one
    ''' script.
    ''' </summary>
    Friend Event ScriptChanged As ScriptChangedHandler

#Region "Settings"

    ''' <summary>
    ''' Reads the SpiHex attribute of the root Settings element. When the attribute is absent, it
    ''' first writes 0 to the file and then returns 0, so later reads find a stored value.
    ''' </summary>
    Friend Shared Function GetStartupMode() As StartupMode
        Dim settingsXml As New XmlDocument()

        settingsXml.Load(ScriptFile.FullName)
        Dim settingHex As XmlNodeList
        Dim value As StartupMode

        settingHex = settingsXml.SelectNodes("Settings/@SpiHex")
        If settingHex.Count > 0 Then
            ' The attribute text is a number, as written by SetStartupMode, and CType turns it
            ' into the enum through its underlying integer.
            value = CType(settingHex(0).Value, StartupMode)
        Else
            SetStartupMode(0)
            value = 0
        End If

        Return value
    End Function


    ''' <summary>
    ''' Stores the mode as its integer text, for example 2 rather than an enum name, which is the
    ''' form GetStartupMode converts back. PreserveWhitespace keeps the file's existing layout when
    ''' it is saved.
    ''' </summary>
    Friend Shared Sub SetStartupMode(ByVal value As StartupMode)
        Dim settingsXml As New XmlDocument
        settingsXml.PreserveWhitespace = True
        settingsXml.Load(ScriptFile.FullName)
        Dim hexAttr As XmlAttribute = settingsXml.CreateAttribute("SpiHex")
        hexAttr.Value = CInt(value).ToString()

        ' The Settings root must exist, or SelectSingleNode returns Nothing and this line throws.
        settingsXml.SelectSingleNode("Settings").Attributes.Append(hexAttr)
        settingsXml.Save(ScriptFile.FullName)
    End Sub


    ''' <summary>
    ''' Same pattern as GetStartupMode: a missing DeviceWorkingMode attribute is written as Spi and
    ''' Spi is returned.
    ''' </summary>
    Friend Shared Function GetDefaultWorkingMode() As MpsseBase.DeviceWorkingMode
        Dim settingsXml As New XmlDocument()

        settingsXml.Load(ScriptFile.FullName)
        Dim settingMode As XmlNodeList
        Dim value As MpsseBase.DeviceWorkingMode

        settingMode = settingsXml.SelectNodes("Settings/@DeviceWorkingMode")
        If settingMode.Count > 0 Then
            value = CType(settingMode(0).Value, MpsseBase.DeviceWorkingMode)
        Else
            SetDefaultWorkingMode(MpsseBase.DeviceWorkingMode.[Spi])
            value = MpsseBase.DeviceWorkingMode.[Spi]
        End If

        Return value
    End Function

    ''' <summary>
    ''' Updates the attribute in place if it exists and creates it otherwise, so the root never
    ''' holds two DeviceWorkingMode attributes. The value is stored as integer text.
    ''' </summary>
    Friend Shared Sub SetDefaultWorkingMode(ByVal value As MpsseBase.DeviceWorkingMode)
        Dim settingsXml As New XmlDocument
        settingsXml.PreserveWhitespace = True
        settingsXml.Load(ScriptFile.FullName)
        Dim settingNode As XmlNode = settingsXml.SelectSingleNode("Settings")
        Dim modeAttr As XmlAttribute = settingNode.Attributes("DeviceWorkingMode")
        If modeAttr Is Nothing Then
            modeAttr = settingsXml.CreateAttribute("DeviceWorkingMode")
            settingNode.Attributes.Append(modeAttr)
        End If
        modeAttr.Value = CInt(value).ToString()
        settingsXml.Save(ScriptFile.FullName)
    End Sub

#End Region

#Region "FTDI devices"

    ''' <summary>
    ''' Returns the names of the items of one mode, sorted by name. With singleScript True, only
    ''' items holding exactly one script child are listed; with False, only items holding zero or
    ''' two or more. For example, an item just made by AddScript has no commands, so it appears only
    ''' when False is passed.
    ''' </summary>
    Friend Shared Function GetScriptTitles( _
            ByVal mode As MpsseBase.DeviceWorkingMode, _
            Optional ByVal singleScript As Boolean = True) As [String]()
        Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)

        Return xe.Root.Elements().Where(Function(xe_) _
                    (xe_.Name = "item") _
                    AndAlso (CType(xe_.@mode, Integer) = mode) _
                    AndAlso (xe_.Elements("script").Count() = 1) = singleScript _
                ).OrderBy(Function(xe_) xe_.@name).Select(Function(xe_) _
                        xe_.@name).ToArray()
    End Function

    ''' <summary>
    ''' Parses every item of the given mode that passes the same single-script filter as
    ''' GetScriptTitles. The result keeps document order, not the sorted order of GetScriptTitles,
    ''' so positions in the two arrays need not line up.
    ''' </summary>
    Friend Shared Function GetScripts( _
            ByVal mode As MpsseBase.DeviceWorkingMode, _
            Optional ByVal singleScript As Boolean = True) As FtScript()

        Dim items As IEnumerable(Of XElement) = _
                XDocument.Load(ScriptFile.FullName).Root.Elements().Where(Function(xe_) _
                        (xe_.Name = "item") _
                        AndAlso (CType(xe_.@mode, Integer) = mode) _
                        AndAlso (xe_.Elements("script").Count() = 1) = singleScript)

        ' The array is sized to the number of matches; with no matches this gives New
        ' FtScript(-1), an empty array.
        Dim ftScripts As FtScript() = New FtScript(items.Count() - 1) {}

        For i As Int32 = 0 To ftScripts.Length - 1
            ' Only Spi and I2c are handled; for any other mode the slot stays Nothing.
            Select Case mode
                Case MpsseBase.DeviceWorkingMode.Spi
                    ftScripts(i) = New FtScript(items(i).@name, ReadSpiScript(items(i)))
                Case MpsseBase.DeviceWorkingMode.I2c
                    ftScripts(i) = New FtScript(items(i).@name, ReadI2cScript(items(i)))
            End Select
        Next

        Return ftScripts
    End Function

    ''' <summary>
    ''' The element is looked up by title alone, whatever its stored mode, and the mode argument
    ''' only picks which parser reads its commands. Returns Nothing when no branch applies.
    ''' </summary>
    Friend Shared Function FindScript( _
                ByVal title As [String], _
                ByVal mode As MpsseBase.DeviceWorkingMode) As FtScript
        Dim xe As XElement = ScriptRepository.FindScriptElement(title)
        If xe IsNot Nothing Then
            Select Case mode
                Case MpsseBase.DeviceWorkingMode.[Spi]
                    Return New FtScript(title, ReadSpiScript(xe))

                Case MpsseBase.DeviceWorkingMode.[I2c]
                    Return New FtScript(title, ReadI2cScript(xe))

            End Select
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates an empty item with no script children. A blank or all-space title does nothing and
    ''' raises no event.
    ''' </summary>
    Friend Shared Sub AddScript(ByVal title As String, ByVal mode As MpsseBase.DeviceWorkingMode)
        If title.Trim().Length > 0 Then
            ' CountTitles returns 0 when the title is free; otherwise the number is appended. For
            ' example, with "Flash" and "Flash #1" present, the new item is named "Flash #2".
            Dim count As Integer = ScriptRepository.CountTitles(title, mode)
            If count > 0 Then
                title += [String].Format(" #{0}", count)
            End If

            Dim xmlScriptSettings As XDocument = XDocument.Load(ScriptFile.FullName)

            Dim newScriptNode As XElement = New XElement("item")
            newScriptNode.Add(New XAttribute("name", title))
            ' The mode is stored as integer text, the form every filter in this class compares
            ' against.
            newScriptNode.Add(New XAttribute("mode", Convert.ToString(CType(mode, Int32))))

            xmlScriptSettings.Root.Add(newScriptNode)
            xmlScriptSettings.Save(ScriptFile.FullName)

            RaiseEvent ModeChanged(mode)
        End If
    End Sub

    ''' <summary>
    ''' Writes a whole SPI script at once, one script child per command in array order. A
    ''' one-element array therefore makes an item that GetScriptTitles lists with singleScript True.
    ''' </summary>
    Friend Shared Sub AddSpiScript(ByVal title As String, ByVal data As MpsseSpiNotify())
        Dim count As Integer = ScriptRepository.CountTitles(title, MpsseBase.DeviceWorkingMode.[Spi])
        If count > 0 Then
            title += [String].Format(" #{0}", count)
        End If

        Dim xmlScriptSettings As XDocument = XDocument.Load(ScriptFile.FullName)

        Dim newScriptNode As XElement = New XElement("item")
        newScriptNode.Add(New XAttribute("name", title))
        newScriptNode.Add(New XAttribute("mode", Convert.ToString(CInt(MpsseBase.DeviceWorkingMode.Spi))))
        Dim s As MpsseSpiNotify
        ' Commands are appended in array order, and that order is the order ReadSpiScript returns
        ' them in.
        For Each s In data
            newScriptNode.Add(SpiToXml(s))
        Next

        xmlScriptSettings.Root.Add(newScriptNode)
        xmlScriptSettings.Save(ScriptFile.FullName)

        RaiseEvent ModeChanged(MpsseBase.DeviceWorkingMode.[Spi])
    End Sub


    ''' <summary>
    ''' Same as AddSpiScript for I2C commands; each command element also carries the final, possibly
    ''' suffixed, title as a name attribute.
    ''' </summary>
    Friend Shared Sub AddI2cScript(ByVal title As String, ByVal data As MpsseI2cNotify())
        Dim count As Integer = ScriptRepository.CountTitles(title, MpsseBase.DeviceWorkingMode.[I2c])
        If count > 0 Then
            title += [String].Format(" #{0}", count)
        End If

        Dim xmlScriptSettings As XDocument = XDocument.Load(ScriptFile.FullName)

        Dim newScriptNode As XElement = New XElement("item")
        newScriptNode.Add(New XAttribute("name", title))
        newScriptNode.Add(New XAttribute("mode", Convert.ToString(CInt(MpsseBase.DeviceWorkingMode.I2c))))
        Dim s As MpsseI2cNotify
        For Each s In data
            Dim command As XElement = I2cToXml(s)
            ' Uses the title after suffixing, so the command's name matches its item's name.
            command.Add(New XAttribute("name", title))
            newScriptNode.Add(command)
        Next

        xmlScriptSettings.Root.Add(newScriptNode)
        xmlScriptSettings.Save(ScriptFile.FullName)

        RaiseEvent ModeChanged(MpsseBase.DeviceWorkingMode.[I2c])
    End Sub

    ''' <summary>
    ''' Deletes the first item whose name and mode both match. The title goes through XPathLiteral
    ''' so quotes in it cannot break the query. Nothing is saved and no event is raised when no item
    ''' matches.
    ''' </summary>
    Friend Shared Sub RemoveScript(ByVal title As String, ByVal mode As MpsseBase.DeviceWorkingMode)
        Dim settingsXml As New XmlDocument
        ' With whitespace not preserved, the saved file loses its original indentation between
        ' elements.
        settingsXml.PreserveWhitespace = False
        settingsXml.Load(ScriptFile.FullName)
        Dim settingsXmlElement As XmlElement = settingsXml.DocumentElement
        Dim xPath As [String] = [String].Format("Settings/item[@name={0} and @mode='{1}']", XPathLiteral(title), Convert.ToString(CType(mode, Integer)))
        Dim foundNodes As XmlNodeList = settingsXml.SelectNodes(xPath)
        If foundNodes.Count > 0 Then
            ' The XPath is evaluated from the document, and its matches are children of the root,
            ' which is why the removal is done on DocumentElement.
            settingsXmlElement.RemoveChild(foundNodes(0))
            settingsXml.Save(ScriptFile.FullName)
            RaiseEvent ModeChanged(mode)
        End If
    End Sub

    ''' <summary>
    ''' newTitle is ByRef, so after the call the caller holds the name actually stored, including
    ''' any " #n" suffix added to avoid a clash.
    ''' </summary>
    Friend Shared Sub RenameScript( _
            ByVal oldTitle As String, ByRef newTitle As String, _
            ByVal mode As MpsseBase.DeviceWorkingMode)
        Dim count As Integer = ScriptRepository.CountTitles(newTitle, mode)
        If count > 0 Then
            newTitle += [String].Format(" #{0}", count)
        End If

        Dim settingsXml As New XmlDocument
        settingsXml.PreserveWhitespace = False
        settingsXml.Load(ScriptFile.FullName)
        ' The query selects the name attribute node itself, so setting its Value renames the item
        ' without touching its commands.
        Dim xPath As [String] = [String].Format("Settings/item[@name={0} and @mode='{1}']/@name", XPathLiteral(oldTitle), Convert.ToString(CType(mode, Integer)))
        Dim foundNodes As XmlNodeList = settingsXml.SelectNodes(xPath)
        If foundNodes.Count > 0 Then
            foundNodes(0).Value = newTitle
            settingsXml.Save(ScriptFile.FullName)
            RaiseEvent ModeChanged(mode)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Appends one SPI command to the item whose name matches title and whose mode matches
    ''' data.DeviceMode. If there is no such item, the file is left unchanged and no event is
    ''' raised.
    ''' </summary>
    Friend Sub AddSpiToScript(ByVal title As String, ByVal data As MpsseSpiNotify)
        Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)
        ' The new command is appended at the end of the first matching item.
        Dim items As IEnumerable(Of XElement) = _
                xe.Root.Elements().Where(Function(xe_) _
                        (xe_.Name = "item") _
                        AndAlso (xe_.@name = title) _
                        AndAlso (CType(xe_.@mode, Integer) = CType(data.DeviceMode, Integer)))

        If items.Count() > 0 Then
            Dim mainNode As XElement = items(0)
            mainNode.Add(SpiToXml(data))
            xe.Save(ScriptFile.FullName)
            ' ScriptChanged is raised only after the save, so a listener that reloads the file
            ' sees the new command.
            RaiseEvent ScriptChanged(data.DeviceMode, title)
        End If
    End Sub

    ''' <summary>
    ''' I2C counterpart of AddSpiToScript; the item is matched on title and data.DeviceMode in the
    ''' same way.
    ''' </summary>
    Friend Sub AddI2cToScript(ByVal title As String, ByVal data As MpsseI2cNotify)
        Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)

        ' The command goes at the end of the first matching item.
        Dim items As IEnumerable(Of XElement) = _
                xe.Root.Elements().Where(Function(xe_) _
                        (xe_.Name = "item") _
                        AndAlso (xe_.@name = title) _
                        AndAlso (CType(xe_.@mode, Integer) = CType(data.DeviceMode, Integer)))

        If items.Count() > 0 Then
            Dim mainNode As XElement = items(0)
            mainNode.Add(I2cToXml(data))
            xe.Save(ScriptFile.FullName)
            RaiseEvent ScriptChanged(data.DeviceMode, title)
        End If
    End Sub

#Region "SPI/I2C rows (ItemsControls mode)"

    ''' <summary>
    ''' index is zero-based among the item's script children and must name an existing command. Only
    ''' the first item matching title and mode is edited.
    ''' </summary>
    Friend Sub RemoveCommand(ByVal title As String, ByVal mode As MpsseBase.DeviceWorkingMode, ByVal index As Integer)
        Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)

        Dim items As IEnumerable(Of XElement) = xe.Root.Elements().Where(Function(xe_) _
                (xe_.Name = "item") _
                AndAlso (xe_.@name = title) _
                AndAlso (CType(xe_.@mode, Integer) = mode))

        If items.Count() > 0 Then
            items(0).Elements("script").ElementAtOrDefault(index).Remove()
            xe.Save(ScriptFile.FullName)
            RaiseEvent ScriptChanged(mode, title)
        End If
    End Sub

    ''' <summary>
    ''' Swaps the command at index with the one after it. The last command, where index + 1 equals
    ''' the count, is left where it is and nothing is saved.
    ''' </summary>
    Friend Sub MoveCommandDown(ByVal title As String, ByVal mode As MpsseBase.DeviceWorkingMode, ByVal index As Integer)
        Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)

        Dim items As IEnumerable(Of XElement) = xe.Root.Elements().Where(Function(xe_) _
                (xe_.Name = "item") _
                AndAlso (xe_.@name = title) _
                AndAlso (CType(xe_.@mode, Integer) = mode))

        If items.Count() > 0 Then
            Dim itm As XElement = items(0)
            Dim scriptsCount As Integer = itm.Elements("script").Count()
            If index + 1 < scriptsCount Then
                ' Trace with commands A, B, C and index 0: xl holds A; removing it leaves B, C;
                ' the element now at index 0 is B; A is added after it, giving B, A, C.
                Dim xl As XElement = itm.Elements("script").ElementAtOrDefault(index)
                itm.Elements("script").ElementAtOrDefault(index).Remove()
                ' After the removal, the element at index is the one that used to follow xl, which
                ' is why the same index is used again here.
                itm.Elements("script").ElementAtOrDefault(index).AddAfterSelf(xl)
                xe.Save(ScriptFile.FullName)
                RaiseEvent ScriptChanged(mode, title)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Swaps the command at index with the one before it. index 0 does nothing, and index must be
    ''' below the command count.
    ''' </summary>
    Friend Sub MoveCommandUp(ByVal title As String, ByVal mode As MpsseBase.DeviceWorkingMode, ByVal index As Integer)
        If index > 0 Then
            Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)

            Dim items As IEnumerable(Of XElement) = xe.Root.Elements().Where(Function(xe_) _
                    (xe_.Name = "item") _
                    AndAlso (xe_.@name = title) _
                    AndAlso (CType(xe_.@mode, Integer) = mode))

            If items.Count() > 0 Then
                Dim itm As XElement = items(0)
                ' Trace with A, B, C and index 2: xl holds B; removing it leaves A, C; the element
                ' at index 1 is now C; B is added after it, giving A, C, B.
                Dim xl As XElement = itm.Elements("script").ElementAtOrDefault(index - 1)
                itm.Elements("script").ElementAtOrDefault(index - 1).Remove()
                itm.Elements("script").ElementAtOrDefault(index - 1).AddAfterSelf(xl)
                xe.Save(ScriptFile.FullName)
                RaiseEvent ScriptChanged(mode, title)
            End If
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Writes the first item with the given name, of any mode, into a new file under an Export
    ''' root, copying the item's XML verbatim. If no item has that name, no file is created.
    ''' </summary>
    Friend Shared Sub ExportScript(ByVal title As String, ByVal fileName As String)
        Dim sxml As New XmlDocument()
        sxml.Load(ScriptFile.FullName)
        Dim itemNode As XmlNode = sxml.SelectSingleNode([String].Format("Settings/item[@name={0}]", XPathLiteral(title)))
        If itemNode IsNot Nothing Then

            Dim settings As New XmlWriterSettings()
            settings.Indent = True
            settings.IndentChars = "    "
            settings.OmitXmlDeclaration = False
            Using xWriter As XmlWriter = XmlWriter.Create(fileName, settings)
                xWriter.WriteStartDocument()
                xWriter.WriteStartElement("Export")
                ' WriteRaw copies the stored markup as it is, so ImportScripts reads back the same
                ' name, mode and script children.
                xWriter.WriteRaw(itemNode.OuterXml)
                xWriter.WriteEndElement()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Accepts two layouts. An Export root holding item elements, as ExportScript writes, adds each
    ''' item with its name, mode and children. An Export root holding only script elements makes
    ''' each one its own single-command item. Imported names are not passed through CountTitles, and
    ''' no event is raised.
    ''' </summary>
    Friend Shared Sub ImportScripts(ByVal fileName As String)
        Dim xmlImport As New XmlDocument
        xmlImport.Load(fileName)

        Dim itemsToImport As XmlNodeList = xmlImport.SelectNodes("Export/item")

        If itemsToImport.Count > 0 Then
            Dim sxml As New XmlDocument()
            sxml.PreserveWhitespace = True
            sxml.Load(ScriptFile.FullName)
            Dim settingNode As XmlNode = sxml.SelectSingleNode("Settings")

            Dim it As XmlNode
            For Each it In itemsToImport
                Dim sItem As XmlElement = sxml.CreateElement("item")
                Dim sAttrName As XmlAttribute = sxml.CreateAttribute("name")
                ' Each imported item must carry name and mode attributes, or Attributes returns
                ' Nothing here and the import throws before anything is saved.
                sAttrName.Value = it.Attributes("name").Value
                sItem.Attributes.Append(sAttrName)
                Dim sAttrMode As XmlAttribute = sxml.CreateAttribute("mode")
                sAttrMode.Value = it.Attributes("mode").Value
                sItem.Attributes.Append(sAttrMode)
                ' Only name and mode are copied from the item's attributes; its children are
                ' carried over through InnerXml.
                sItem.InnerXml = it.InnerXml
                settingNode.AppendChild(sItem)
            Next

            sxml.Save(ScriptFile.FullName)
        Else
            ' Fallback used only when the file has no Export/item elements.
            Dim itemsToImport2 As XmlNodeList = xmlImport.SelectNodes("Export/script")
            If itemsToImport2.Count > 0 Then
                Dim sxml As New XmlDocument()
                sxml.PreserveWhitespace = True
                sxml.Load(ScriptFile.FullName)
                Dim settingNode As XmlNode = sxml.SelectSingleNode("Settings")

                Dim it As XmlNode
                For Each it In itemsToImport2
                    Dim sItem As XmlNode = sxml.CreateElement("item")
                    ' The script element is placed inside the new item, so each imported command
                    ' becomes a separate one-command item.
                    sItem.InnerXml += it.OuterXml

                    Dim sAttrName As XmlAttribute = sxml.CreateAttribute("name")
                    ' Name and mode are read from the script element itself, so each script
                    ' element must carry both attributes.
                    sAttrName.Value = it.Attributes("name").Value
                    sItem.Attributes.Append(sAttrName)

                    Dim sAttrMode As XmlAttribute = sxml.CreateAttribute("mode")
                    sAttrMode.Value = it.Attributes("mode").Value
                    sItem.Attributes.Append(sAttrMode)

                    settingNode.AppendChild(sItem)
                Next

                sxml.Save(ScriptFile.FullName)
            End If
        End If
    End Sub


#Region "Private methods"

    ''' <summary>
    ''' Matches on name alone and returns the first item in document order with that name.
    ''' </summary>
    Private Shared Function FindScriptElement(ByVal title As String) As XElement
        Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)
        Dim xelms As IEnumerable(Of XElement) = xe.Root.Elements().Where(Function(xe_) _
                        ((xe_.Name = "item") AndAlso (xe_.@name = title)))

        Return If(xelms Is Nothing, Nothing, xelms(0))
    End Function

    ''' <summary>
    ''' Quotes text as an XPath string literal. XPath has no escape, so text holding both quote
    ''' marks is joined with concat().
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal text As String) As String
        ' Text without an apostrophe is wrapped in apostrophes, for example Flash becomes 'Flash'.
        If Not text.Contains("'") Then Return "'" & text & "'"
        If Not text.Contains("""") Then Return """" & text & """"
        ' Example: It's "x" becomes concat('It',"'",'s "x"'), where each apostrophe is cut out of
        ' the apostrophe-quoted parts and supplied on its own inside double quotes.
        Return "concat('" & text.Replace("'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' Gives the number for the next copy of title among items of the same mode: one past the
    ''' highest " #n" in use, or 1 when only the title itself is taken. For example, with "Flash"
    ''' and "Flash #1" present, the next copy is named "Flash #2"; 0 means the title is free.
    ''' </summary>
    Private Shared Function CountTitles( _
            ByVal title As String, ByVal mode As MpsseBase.DeviceWorkingMode) As Integer
        Dim xe As XDocument = XDocument.Load(ScriptFile.FullName)

        ' StartsWith only narrows the candidates; the anchored regex below makes the exact
        ' decision, so "Flashy" passes StartsWith("Flash") but is not counted.
        Dim items As IEnumerable(Of String) = xe.Root.Elements().Where(Function(xe_) _
                    ((xe_.Name = "item") _
                    AndAlso (xe_.@mode = Convert.ToString(CType(mode, Integer))) _
                    AndAlso xe_.@name.StartsWith(title))).[Select](Function(xl) xl.@name)
        Dim count As Integer = 0
        ' The title is escaped, so characters such as "+" or "(" in a name match literally. Group
        ' 2 captures the digits of an optional " #n".
        Dim regex As New Regex([String].Format("^{0}( #([0-9]+))?$", Regex.Escape(title)))
        Dim itemN As String
        For Each itemN In items
            Dim found As Match = regex.Match(itemN)
            If found.Success Then
                ' A bare title counts as 1 and " #n" counts as n + 1, and the largest value wins.
                ' For example, "Flash #07" alone gives 8.
                count = Math.Max(count, If(found.Groups(2).Success, CInt(found.Groups(2).Value) + 1, 1))
            End If
        Next

        Return count
    End Function

    ''' <summary>
    ''' Builds one notify object per script child, in document order. An attribute that is absent
    ''' leaves the value set by the constructor.
    ''' </summary>
    Private Shared Function ReadSpiScript(ByVal xScript As XElement) As MpsseSpiNotify()
        Dim xesNewScript As IEnumerable(Of XElement) = xScript.Elements("script")
        Dim spiScript As MpsseSpiNotify() = New MpsseSpiNotify(xesNewScript.Count() - 1) {}
        For i As Integer = 0 To spiScript.Length - 1
            ' If one attribute fails to convert, the rest of that command's attributes are
            ' skipped, but the object keeps the values already read and stays in the array; the
            ' next command is still read.
            Try
                spiScript(i) = New MpsseSpiNotify(-1, False)
                Dim xeNewScript As XElement = xesNewScript(i)
                Dim spi As MpsseSpiNotify = spiScript(i)
                If xeNewScript.@ClockFrequency IsNot Nothing Then
                    spi.ClockFrequency = CType(xeNewScript.@ClockFrequency, Integer)
                End If

                If xeNewScript.@CsActiveLow IsNot Nothing Then
                    ' Booleans are stored as 0 or 1 by SpiToXml, and CType turns the numeric text
                    ' "1" into True and "0" into False.
                    spi.CsActiveLow = CType(xeNewScript.@CsActiveLow, Boolean)
                End If

                If xeNewScript.@SpiMode IsNot Nothing Then
                    spi.SpiMode = CType(xeNewScript.@SpiMode, Integer)
                End If

                If xeNewScript.@Latency IsNot Nothing Then
                    spi.Latency = CType(xeNewScript.@Latency, Integer)
                End If

                If xeNewScript.@ClosedPinStates IsNot Nothing Then
                    spi.ClosedPinStates = CType(xeNewScript.@ClosedPinStates, Integer)
                End If

                If xeNewScript.@InitPinStates IsNot Nothing Then
                    spi.InitPinStates = CType(xeNewScript.@InitPinStates, Integer)
                End If

                If xeNewScript.@xDBUS IsNot Nothing Then
                    spi.xDBUS = CType(xeNewScript.@xDBUS, Integer)
                End If

                If xeNewScript.@AddPreamble IsNot Nothing Then
                    spi.AddPreamble = CType(xeNewScript.@AddPreamble, Boolean)
                End If

                If xeNewScript.@AddCommand IsNot Nothing Then
                    spi.AddCommand = CType(xeNewScript.@AddCommand, Boolean)
                End If

                If xeNewScript.@ReadBufferSize IsNot Nothing Then
                    spi.ReadBufferSize = CType(xeNewScript.@ReadBufferSize, Integer)
                End If

                If xeNewScript.@SaveReadToBin IsNot Nothing Then
                    spi.SaveReadToBin = CType(xeNewScript.@SaveReadToBin, Boolean)
                End If

                If xeNewScript.@SaveReadToText IsNot Nothing Then
                    spi.SaveReadToText = CType(xeNewScript.@SaveReadToText, Boolean)
                End If

                If xeNewScript.@MsbFirst IsNot Nothing Then
                    spi.MsbFirst = CType(xeNewScript.@MsbFirst, Boolean)
                End If

                If xeNewScript.@ReadCyclesCount IsNot Nothing Then
                    spi.ReadCyclesCount = CType(xeNewScript.@ReadCyclesCount, Integer)
                End If

                If xeNewScript.@WriteCyclesCount IsNot Nothing Then
                    spi.WriteCyclesCount = CType(xeNewScript.@WriteCyclesCount, Integer)
                End If

                If xeNewScript.@Command IsNot Nothing Then
                    ' Dash-separated hex text such as "0A-FF", turned into bytes by HexToBytes.
                    spi.Command = HexToBytes(xeNewScript.@Command)
                End If

                If xeNewScript.@Preamble IsNot Nothing Then
                    spi.Preamble = HexToBytes(xeNewScript.@Preamble)
                End If

                If xeNewScript.@BytesPerLine IsNot Nothing Then
                    spi.BytesPerLine = CType(xeNewScript.@BytesPerLine, Integer)
                End If

                If xeNewScript.@WriteBufferSize IsNot Nothing Then
                    spi.WriteBufferSize = CType(xeNewScript.@WriteBufferSize, Integer)
                End If

                If xeNewScript.@FileToWrite IsNot Nothing Then
                    Dim smf As [String] = xeNewScript.@FileToWrite
                    ' An empty FileToWrite attribute leaves the file unset instead of building a
                    ' FileInfo from an empty path.
                    If Not [String].IsNullOrEmpty(smf) Then
                        spi.FileToWrite = New FileInfo(smf)
                    End If
                End If

                If xeNewScript.@ConfigAction IsNot Nothing Then
                    ' Stored as integer text, so it is parsed as Integer first and then cast to
                    ' the enum.
                    spi.ConfigAction = CType(CType(xeNewScript.@ConfigAction, Integer), MpsseBase.ConfigActions)
                End If

                If xeNewScript.@ConfigDelay IsNot Nothing Then
                    spi.ConfigDelay = CType(xeNewScript.@ConfigDelay, Integer)
                End If

                If xeNewScript.@ConfigComment IsNot Nothing Then
                    spi.ConfigComment = xeNewScript.@ConfigComment
                End If
            Catch ex As Exception
            End Try
        Next

        Return spiScript
    End Function

    ''' <summary>
    ''' I2C counterpart of ReadSpiScript, with the same per-command Try and the same handling of
    ''' absent attributes.
    ''' </summary>
    Private Shared Function ReadI2cScript(ByVal xScript As XElement) As MpsseI2cNotify()
        Dim xesNewScript As IEnumerable(Of XElement) = xScript.Elements("script")
        Dim i2cScript As MpsseI2cNotify() = New MpsseI2cNotify(xesNewScript.Count() - 1) {}
        For i As Integer = 0 To i2cScript.Length - 1
            Try
                i2cScript(i) = New MpsseI2cNotify(-1, False)
                Dim xeNewScript As XElement = xesNewScript(i)
                Dim i2c As MpsseI2cNotify = i2cScript(i)

                If xeNewScript.@ClockFrequency IsNot Nothing Then
                    ' I2C speed is stored under the ClockFrequency attribute, the same name the
                    ' SPI commands use; I2cToXml writes it under that name.
                    i2c.Speed = CType(xeNewScript.@ClockFrequency, Integer)
                End If

                If xeNewScript.@Latency IsNot Nothing Then
                    i2c.Latency = CType(xeNewScript.@Latency, Integer)
                End If

                If xeNewScript.@DisableThreePhaseClocking IsNot Nothing Then
                    i2c.DisableThreePhaseClocking = CType(xeNewScript.@DisableThreePhaseClocking, Boolean)
                End If

                If xeNewScript.@DisableDriveOnlyZero IsNot Nothing Then
                    i2c.DisableDriveOnlyZero = CType(xeNewScript.@DisableDriveOnlyZero, Boolean)
                End If

                If xeNewScript.@Address IsNot Nothing Then
                    i2c.Address = CType(xeNewScript.@Address, Integer)
                End If

                If xeNewScript.@StartBit IsNot Nothing Then
                    i2c.StartBit = CType(xeNewScript.@StartBit, Boolean)
                End If

                If xeNewScript.@StopBit IsNot Nothing Then
                    i2c.StopBit = CType(xeNewScript.@StopBit, Boolean)
                End If

                If xeNewScript.@BreakOnNac IsNot Nothing Then
                    i2c.BreakOnNac = CType(xeNewScript.@BreakOnNac, Boolean)
                End If

                If xeNewScript.@NacLastByte IsNot Nothing Then
                    i2c.NacLastByte = CType(xeNewScript.@NacLastByte, Boolean)
                End If

                If xeNewScript.@FastBitTransfer IsNot Nothing Then
                    i2c.FastBitTransfer = CType(xeNewScript.@FastBitTransfer, Boolean)
                End If

                If xeNewScript.@FastByteTransfer IsNot Nothing Then
                    i2c.FastByteTransfer = CType(xeNewScript.@FastByteTransfer, Boolean)
                End If

                If xeNewScript.@NoAddress IsNot Nothing Then
                    i2c.NoAddress = CType(xeNewScript.@NoAddress, Boolean)
                End If

                If xeNewScript.@AddPreamble IsNot Nothing Then
                    i2c.AddPreamble = CType(xeNewScript.@AddPreamble, Boolean)
                End If

                If xeNewScript.@AddCommand IsNot Nothing Then
                    i2c.AddCommand = CType(xeNewScript.@AddCommand, Boolean)
                End If

                If xeNewScript.@ReadBufferSize IsNot Nothing Then
                    i2c.ReadBufferSize = CType(xeNewScript.@ReadBufferSize, Integer)
                End If

                If xeNewScript.@SaveReadToBin IsNot Nothing Then
                    i2c.SaveReadToBin = CType(xeNewScript.@SaveReadToBin, Boolean)
                End If

                If xeNewScript.@SaveReadToText IsNot Nothing Then
                    i2c.SaveReadToText = CType(xeNewScript.@SaveReadToText, Boolean)
                End If

                If xeNewScript.@ReadCyclesCount IsNot Nothing Then
                    i2c.ReadCyclesCount = CType(xeNewScript.@ReadCyclesCount, Integer)
                End If

                If xeNewScript.@WriteCyclesCount IsNot Nothing Then
                    i2c.WriteCyclesCount = CType(xeNewScript.@WriteCyclesCount, Integer)
                End If

                If xeNewScript.@Command IsNot Nothing Then
                    i2c.Command = HexToBytes(xeNewScript.@Command)
                End If

                If xeNewScript.@Preamble IsNot Nothing Then
                    i2c.Preamble = HexToBytes(xeNewScript.@Preamble)
                End If

                If xeNewScript.@BytesPerLine IsNot Nothing Then
                    i2c.BytesPerLine = CType(xeNewScript.@BytesPerLine, Integer)
                End If

                If xeNewScript.@FileToWrite IsNot Nothing Then
                    Dim smf As [String] = xeNewScript.@FileToWrite
                    If Not [String].IsNullOrEmpty(smf) Then
                        i2c.FileToWrite = New FileInfo(smf)
                    End If
                End If

                If xeNewScript.@ConfigAction IsNot Nothing Then
                    i2c.ConfigAction = CType(CType(xeNewScript.@ConfigAction, Integer), MpsseBase.ConfigActions)
                End If

                If xeNewScript.@ConfigDelay IsNot Nothing Then
                    i2c.ConfigDelay = CType(xeNewScript.@ConfigDelay, Integer)
                End If

                If xeNewScript.@ConfigComment IsNot Nothing Then
                    i2c.ConfigComment = xeNewScript.@ConfigComment
                End If
            Catch ex As Exception
            End Try
        Next

        Return i2cScript
    End Function

    ''' <summary>
    ''' Writes every SPI setting as an attribute, with booleans as 0 or 1 so that ReadSpiScript's
    ''' CType can read them back. The attributes after the literal are written only when they carry
    ''' information.
    ''' </summary>
    Private Shared Function SpiToXml(ByVal spi As MpsseSpiNotify) As XElement
        Dim item As XElement = <script
                                   ClockFrequency=<%= spi.ClockFrequency %>
                                   CsActiveLow=<%= Convert.ToByte(spi.CsActiveLow) %>
                                   SpiMode=<%= spi.SpiMode %>
                                   Latency=<%= spi.Latency %>
                                   MsbFirst=<%= Convert.ToByte(spi.MsbFirst) %>
                                   ClosedPinStates=<%= spi.ClosedPinStates %>
                                   InitPinStates=<%= spi.InitPinStates %>
                                   xDBUS=<%= spi.xDBUS %>
                                   AddPreamble=<%= Convert.ToByte(spi.AddPreamble) %>
                                   WriteBufferSize=<%= spi.WriteBufferSize %>
                                   AddCommand=<%= Convert.ToByte(spi.AddCommand) %>
                                   ReadBufferSize=<%= spi.ReadBufferSize %>
                                   SaveReadToBin=<%= Convert.ToByte(spi.SaveReadToBin) %>
                                   SaveReadToText=<%= Convert.ToByte(spi.SaveReadToText) %>
                                   BytesPerLine=<%= spi.BytesPerLine %>
                                   FileToWrite=<%= spi.FileToWrite %>
                                   ConfigAction=<%= CType(spi.ConfigAction, Integer) %>/>

        ' A cycle count of 1 is left out, so the attribute appears only for other values.
        If spi.WriteCyclesCount <> 1 Then
            item.Add(New XAttribute("WriteCyclesCount", spi.WriteCyclesCount))
        End If
        If spi.ReadCyclesCount <> 1 Then
            item.Add(New XAttribute("ReadCyclesCount", spi.ReadCyclesCount))
        End If
        ' Command and Preamble bytes are stored only when their flag is set, so bytes kept while
        ' the flag is off are not saved.
        If spi.AddCommand Then
            item.Add(New XAttribute("Command", BytesToHex(spi.Command)))
        End If
        If spi.AddPreamble Then
            item.Add(New XAttribute("Preamble", BytesToHex(spi.Preamble)))
        End If

        If spi.ConfigComment.Length > 0 Then
            item.Add(New XAttribute("ConfigComment", spi.ConfigComment))
        End If
        ' A delay of zero or less is not written.
        If spi.ConfigDelay > 0 Then
            item.Add(New XAttribute("ConfigDelay", spi.ConfigDelay))
        End If

        Return item
    End Function

    ''' <summary>
    ''' Same layout as SpiToXml for I2C, except that Speed is written under the ClockFrequency
    ''' attribute, which is where ReadI2cScript looks for it.
    ''' </summary>
    Private Shared Function I2cToXml(ByVal i2c As MpsseI2cNotify) As XElement
        Dim item As XElement = <script
                                   ClockFrequency=<%= i2c.Speed %>
                                   Latency=<%= i2c.Latency %>
                                   DisableThreePhaseClocking=<%= Convert.ToByte(i2c.DisableThreePhaseClocking) %>
                                   DisableDriveOnlyZero=<%= Convert.ToByte(i2c.DisableDriveOnlyZero) %>
                                   Address=<%= i2c.Address %>
                                   StartBit=<%= Convert.ToByte(i2c.StartBit) %>
                                   StopBit=<%= Convert.ToByte(i2c.StopBit) %>
                                   BreakOnNac=<%= Convert.ToByte(i2c.BreakOnNac) %>
                                   NacLastByte=<%= Convert.ToByte(i2c.NacLastByte) %>
                                   FastBitTransfer=<%= Convert.ToByte(i2c.FastBitTransfer) %>
                                   FastByteTransfer=<%= Convert.ToByte(i2c.FastByteTransfer) %>
                                   NoAddress=<%= Convert.ToByte(i2c.NoAddress) %>
                                   AddPreamble=<%= Convert.ToByte(i2c.AddPreamble) %>
                                   AddCommand=<%= Convert.ToByte(i2c.AddCommand) %>
                                   ReadBufferSize=<%= i2c.ReadBufferSize %>
                                   SaveReadToBin=<%= Convert.ToByte(i2c.SaveReadToBin) %>
                                   SaveReadToText=<%= Convert.ToByte(i2c.SaveReadToText) %>
                                   BytesPerLine=<%= i2c.BytesPerLine %>
                                   FileToWrite=<%= i2c.FileToWrite %>
                                   ConfigAction=<%= CType(i2c.ConfigAction, Integer) %>/>

        If i2c.WriteCyclesCount <> 1 Then
            item.Add(New XAttribute("WriteCyclesCount", i2c.WriteCyclesCount))
        End If
        If i2c.ReadCyclesCount <> 1 Then
            item.Add(New XAttribute("ReadCyclesCount", i2c.ReadCyclesCount))
        End If
        If i2c.AddCommand Then
            item.Add(New XAttribute("Command", BytesToHex(i2c.Command)))
        End If
        If i2c.AddPreamble Then
            item.Add(New XAttribute("Preamble", BytesToHex(i2c.Preamble)))
        End If

        If i2c.ConfigComment.Length > 0 Then
            item.Add(New XAttribute("ConfigComment", i2c.ConfigComment))
        End If
        If i2c.ConfigDelay > 0 Then
            item.Add(New XAttribute("ConfigDelay", i2c.ConfigDelay))
        End If

        Return item
    End Function

    ''' <summary>
    ''' Formats each byte as two uppercase hex digits joined by dashes: { 10, 255 } gives "0A-FF".
    ''' An empty list gives an empty string.
    ''' </summary>
    Public Shared Function BytesToHex(ByVal bytes As List(Of Byte)) As String
        Dim sb As New StringBuilder()
        For Each b As Byte In bytes
            sb.Append(b.ToString("X2"))
            sb.Append("-")
        Next
        ' Removes the dash after the last byte; the check skips this when the list is empty.
        If sb.Length > 0 Then
            sb = sb.Remove(sb.Length - 1, 1)
        End If
        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Inverse of BytesToHex, accepting dashes or spaces as separators: "0A-FF" and "0A FF" both
    ''' give { 10, 255 }. Empty pieces from repeated separators are skipped, and an empty or Nothing
    ''' text gives an empty list.
    ''' </summary>
    Public Shared Function HexToBytes(ByVal text As String) As List(Of Byte)
        Dim list As New List(Of Byte)()
        If Not [String].IsNullOrEmpty(text) Then
            Dim spl As [String]() = text.Split("-"c, " "c)
            list = New List(Of Byte)(spl.Length)
            For Each i As [String] In spl
                If i.Trim().Length > 0 Then
                    ' Each piece is parsed as hex, so a piece that is not hex or is above FF
                    ' throws; the read loops in ReadSpiScript and ReadI2cScript catch this per
                    ' command.
                    list.Add(Byte.Parse(i, System.Globalization.NumberStyles.HexNumber))
                End If
            Next
        End If
        Return list
    End Function

#End Region

End Class
End Namespace
