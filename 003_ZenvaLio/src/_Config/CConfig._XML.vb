' Reads and writes settings as XML, either from a file or from XML text held in the file name;
' each child element of a section becomes a detail. Before each load, _LoadMode scans the document
' once to choose the layout: whether a root element wraps the sections, what that root is called,
' and whether the data sits in attributes. _Load then reads element text, or hands off to
' _Load_WithAttribute for the attribute layout, raising _evArrayInsert for each value. _Save
' writes elements only and reuses the root name and ReadMode left by the last load.
Imports ZenvaLio._Common._Generic
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

    Private Class CConfig_XML : Implements InterfaceConfig

#Region "- Declaration -"

        Private Const XML_OWNER_ROOT As String = "Settings"

        ''' <summary>
        ''' Holds the layout found by the last _LoadMode; before any load, OwnerRoot is Nothing and
        ''' ReadMode is WithoutOwner.
        ''' </summary>
        Private stPrivate As S_Private

        Public Event _evArrayInsert(ByVal Header As String, ByVal Detail As String, ByVal Value As String, ByRef iIndexHeader As Int64, ByVal iIndexDetail As Int64) Implements InterfaceConfig._evArrayInsert

#End Region

#Region "- Structure -"

        Private Structure S_Private
            Public oXmlData As S_XML
        End Structure

        Private Structure S_XML

            Public OwnerRoot As String
            Public ReadMode As EnumXMLReadMode
            Public WithAttributes As Boolean

        End Structure

#End Region

#Region "- Enumeration -"

        ''' <summary>
        ''' WithOwner means the sections are wrapped in a root element that is not itself a section.
        ''' </summary>
        Private Enum EnumXMLReadMode As Integer

            WithoutOwner
            WithOwner

        End Enum


#End Region

#Region "- Properti -"

        Public Property _Delimiter As String Implements InterfaceConfig._Delimiter
        Public Property _IsFilename As Boolean Implements InterfaceConfig._IsFilename

#End Region

#Region "- Public Method -"

        ''' <summary>
        ''' Returns True when a section ends, an empty element closes or a value is handed on;
        ''' failures while reading are swallowed.
        ''' </summary>
        Private Function _Load(ByVal Filename As String, ByVal oEncoding As System.Text.Encoding) As Boolean Implements InterfaceConfig._Load
            Dim xRead As Xml.XmlTextReader = Nothing
            Dim sData As String = ""
            Dim iLevel As Integer

            Dim sDataHeader As String = ""

            Dim bAddHeader As Boolean
            Dim bRecordHeader As Boolean
            Dim bLoad As Boolean
            Dim lValue As Long = -1

            Dim srOpen As IO.StreamReader = Nothing
            Dim srMemory As IO.StringReader = Nothing

            _LoadMode(Filename, oEncoding)

            If stPrivate.oXmlData.WithAttributes Then
                bLoad = _Load_WithAttribute(Filename, oEncoding)
                GoTo exit_sub
            End If

            Try
                If _IsFilename Then
                    ' The True flag lets a byte order mark override oEncoding.
                    srOpen = New IO.StreamReader(Filename, oEncoding, True)
                    xRead = New Xml.XmlTextReader(srOpen)
                Else
                    srMemory = New IO.StringReader(Filename)
                    xRead = New Xml.XmlTextReader(srMemory)
                End If
                ' With no resolver, DTDs and external entities named in the document are not
                ' fetched.
                xRead.XmlResolver = Nothing

                Try

                    If stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithOwner Then
                        ' MoveToContent stops on the root element and the Read below steps past
                        ' it, so the root is not counted as a section.
                        xRead.MoveToContent()
                    End If

                    ' iLevel counts depth from the first element read: 0 for a section, 1 for a
                    ' key. Example: <Main><Port>80</Port></Main> raises one insert of Main, Port,
                    ' 80.
                    iLevel = -1

                    With xRead
                        Do While .Read

                            Select Case .NodeType

                                Case Xml.XmlNodeType.Element

                                    ' A child element that opens while a key is still open takes
                                    ' that key's place: the depth steps back first, so the child
                                    ' is read as a key of the same section.
                                    If bAddHeader Then
                                        bAddHeader = False
                                        iLevel = iLevel - 1

                                        If iLevel = -1 Then
                                            bLoad = True
                                            lValue = -1
                                            sDataHeader = ""
                                            bRecordHeader = False
                                        End If

                                        sData = ""

                                    End If

                                    iLevel = iLevel + 1

                                    If iLevel = 0 Then
                                        sDataHeader = .Name
                                        lValue = -1
                                        bRecordHeader = True

                                    ElseIf iLevel = 1 Then
                                        sData = .Name
                                        bAddHeader = True

                                    End If

                                    ' Self-closing elements produce no EndElement node, so the
                                    ' depth is closed here; an empty key therefore adds no detail,
                                    ' and an empty section adds no header.
                                    If .IsEmptyElement Then
                                        bAddHeader = False
                                        iLevel = iLevel - 1

                                        If iLevel = -1 Then
                                            bLoad = True
                                            lValue = -1
                                            sDataHeader = ""
                                            bRecordHeader = False
                                        End If

                                        sData = ""
                                    End If

                                Case Xml.XmlNodeType.Text, Xml.XmlNodeType.CDATA

                                    If bAddHeader Then
                                        bLoad = True
                                        ' Each text or CDATA node raises its own insert, so a key
                                        ' holding both yields two details of that name.
                                        RaiseEvent _evArrayInsert(sDataHeader, sData, .Value, lValue, -1)
                                    End If

                                Case Xml.XmlNodeType.EndElement

                                    bAddHeader = False
                                    iLevel = iLevel - 1
                                    ' Depth -1 means the section has closed, so the next section
                                    ' starts with a fresh header index.
                                    If iLevel = -1 Then
                                        bRecordHeader = False
                                        bLoad = True
                                        lValue = -1
                                        sDataHeader = ""
                                    End If

                                    sData = ""

                            End Select

                        Loop
                    End With
                Catch ex As Exception
                End Try
                xRead.Close()
            Catch ex As Exception
            End Try

            Try
                If Not srOpen Is Nothing Then
                    srOpen.Close()
                    srOpen.Dispose()
                End If
                If Not srMemory Is Nothing Then
                    srMemory.Close()
                    srMemory.Dispose()
                End If
            Catch ex As Exception
            End Try

exit_sub:
            sDataHeader = Nothing
            sData = Nothing
            xRead = Nothing
            srOpen = Nothing
            srMemory = Nothing

            Return bLoad

        End Function

        ''' <summary>
        ''' Returns True after the whole document is written; in file mode, a failed copy after a
        ''' redirected write turns it back to False.
        ''' </summary>
        Public Function _Save(ByRef Filename As String, ByVal oEncoding As System.Text.Encoding, ByVal vHeader As List(Of InterfaceConfig.C_Header)) As Boolean Implements InterfaceConfig._Save
            Dim bSave As Boolean
            Dim xWrite As Xml.XmlTextWriter = Nothing

            Dim iHeader As Int64

            Dim iTemp As Integer
            Dim iTempMax As Integer = 2

            Dim sFilenameFolder As String
            Dim sFilename As String

            Dim oData As New System.Text.StringBuilder

            Dim xWriter As System.Xml.XmlWriter = Nothing
            Dim oStringWriter As System.IO.StringWriter = Nothing

            bSave = False

            If String.IsNullOrEmpty(Filename) Then GoTo Exit_Sub

            sFilenameFolder = _Folder._Name(_Folder.EnumFolder._TemporaryWeldaRix)

            ' An unset root name becomes "Settings". Otherwise, when the first section carries the
            ' root name, which is how a document read without an owner records it, the root is
            ' renamed to "Settings" so that a written root does not share that section's name.
            If String.IsNullOrEmpty(stPrivate.oXmlData.OwnerRoot) Then stPrivate.oXmlData.OwnerRoot = XML_OWNER_ROOT Else If vHeader.Count > 0 Then If String.Compare(vHeader(0).Text, stPrivate.oXmlData.OwnerRoot, True) = 0 Then If Not String.Compare(vHeader(0).Text, XML_OWNER_ROOT, True) = 0 Then stPrivate.oXmlData.OwnerRoot = XML_OWNER_ROOT

            sFilename = Filename

            For iTemp = 1 To iTempMax

                Try

                    If _IsFilename Then

                        ' File mode writes straight to the path with three-space indenting.
                        xWrite = New Xml.XmlTextWriter(sFilename, oEncoding)
                        xWrite.Formatting = Xml.Formatting.Indented
                        xWrite.Indentation = 3

                        xWrite.WriteStartDocument()
                        ' The root element is written unless there is exactly one header and the file
                        ' was read without an owner: that single section becomes the document
                        ' element itself, and with no section the empty root keeps the document valid.
                        If vHeader.Count <> 1 OrElse stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithOwner Then xWrite.WriteStartElement(stPrivate.oXmlData.OwnerRoot)

                        For iHeader = 0 To vHeader.Count - 1

                            If vHeader(iHeader).Text Is Nothing Then Continue For
                            If vHeader(iHeader).Text = "" Then Continue For

                            ' Each section becomes an element named after its header, and each
                            ' detail becomes a child element with the value as its text; this is
                            ' the shape that _Load reads back.
                            xWrite.WriteStartElement(vHeader(iHeader).Text)

                            For iDetail As Integer = 0 To vHeader(iHeader).vDetail.Count - 1
                                xWrite.WriteElementString(vHeader(iHeader).vDetail(iDetail).Text, vHeader(iHeader).vDetail(iDetail).Value)
                            Next

                            xWrite.WriteEndElement()

                        Next

                        ' The root is closed only when it was opened, by the same test.
                        If vHeader.Count <> 1 OrElse stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithOwner Then xWrite.WriteEndElement()
                        xWrite.WriteEndDocument()

                        xWrite.Flush()
                        xWrite.Close()

                    Else

                        ' In memory mode the text is rebuilt from scratch on each attempt.
                        ' XmlWriter.Create over a StringBuilder uses default settings, so the
                        ' output is not indented and its declaration names UTF-16.
                        oData.Clear()

                        oStringWriter = New System.IO.StringWriter(oData)
                        xWriter = Xml.XmlWriter.Create(oData)

                        xWriter.WriteStartDocument()
                        If vHeader.Count <> 1 OrElse stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithOwner Then xWriter.WriteStartElement(stPrivate.oXmlData.OwnerRoot)

                        For iHeader = 0 To vHeader.Count - 1

                            If vHeader(iHeader).Text Is Nothing Then Continue For
                            If vHeader(iHeader).Text = "" Then Continue For

                            xWriter.WriteStartElement(vHeader(iHeader).Text)

                            For iDetail As Integer = 0 To vHeader(iHeader).vDetail.Count - 1
                                xWriter.WriteElementString(vHeader(iHeader).vDetail(iDetail).Text, vHeader(iHeader).vDetail(iDetail).Value)
                            Next

                            xWriter.WriteEndElement()

                        Next

                        If vHeader.Count <> 1 OrElse stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithOwner Then xWriter.WriteEndElement()
                        xWriter.WriteEndDocument()

                        xWriter.Flush()
                        xWriter.Close()

                    End If

                    ' Reaching this line means the document was written; iTemp jumps to iTempMax
                    ' so the loop ends after this pass.
                    bSave = True
                    iTemp = iTempMax

                Catch ex As Exception
                    _Error._Exception = ex
                    ' Closing the writer after a failure releases the file before the second
                    ' attempt.
                    If xWrite IsNot Nothing Then xWrite.Close()

                End Try

                xWrite = Nothing

                xWriter = Nothing

                ' The redirect and copy apply to file mode only. A "C:\" target that failed is
                ' rewritten into the folder from _Folder._Name, which is created first. After a
                ' good second write the result is copied over the target and the written file is
                ' passed to _File._Delete; other targets are written again in place.
                If _IsFilename Then

                    Select Case iTemp

                        Case 1

                            'Copy from local temporary to remote Filename
                            If sFilename.ToUpper.StartsWith("C:\") Then
                                If _Folder._Create(sFilenameFolder) = False Then
                                    Exit For
                                Else
                                    sFilename = sFilenameFolder & _File._GetFileName(sFilename, True)
                                End If
                            End If

                        Case 2

                            If bSave = False Then _
                            Continue For

                            If String.Compare(sFilename, Filename, True) = 0 Then _
                            Continue For

                            If _File._Copy(sFilename, Filename, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException) Then
                                'success copy
                                _File._Delete(sFilename)
                                _Error._Exception = Nothing
                            Else
                                bSave = False
                            End If

                    End Select

                Else

                    ' In memory mode a successful save replaces the caller's string by the
                    ' written XML. CConfig._Save passes stPrivate.Filename, so the stored text
                    ' becomes the saved XML.
                    If bSave Then Filename = oData.ToString
                    Try

                        If Not oStringWriter Is Nothing Then
                            oStringWriter.Close()
                            oStringWriter.Dispose()
                            oStringWriter = Nothing
                        End If

                    Catch ex2 As Exception
                    End Try

                End If

            Next

Exit_Sub:

            Try

                If Not oStringWriter Is Nothing Then
                    oStringWriter.Close()
                    oStringWriter.Dispose()
                End If

            Catch ex As Exception
            End Try

            oData.Clear()
            sFilename = ""

            oData = Nothing
            sFilename = Nothing

            Return bSave

        End Function

#End Region

#Region "- Private Method -"

        ''' <summary>
        ''' Sets OwnerRoot to the first element's name and stops at the first text node or
        ''' attributed element. Text deeper than level 1 means a root wraps the sections, so
        ''' ReadMode becomes WithOwner. Attributes switch on WithAttributes, and also WithOwner when
        ''' they appear below the first element. Example:
        ''' &lt;Settings&gt;&lt;Main&gt;&lt;Port&gt;80&lt;/Port&gt;&lt;/Main&gt;&lt;/Settings&gt;
        ''' gives WithOwner with OwnerRoot Settings, while
        ''' &lt;Main&gt;&lt;Port&gt;80&lt;/Port&gt;&lt;/Main&gt; gives WithoutOwner with OwnerRoot
        ''' Main. A missing or broken document leaves Settings, WithoutOwner and no attributes.
        ''' </summary>
        Private Sub _LoadMode(ByVal Filename As String, ByVal oEncoding As System.Text.Encoding)

            Dim xRead As Xml.XmlTextReader = Nothing
            Dim sData As String
            Dim iLevel As Integer
            Dim bOwner As Boolean

            Dim srOpen As IO.StreamReader = Nothing
            Dim srMemory As IO.StringReader = Nothing

            bOwner = True

            stPrivate.oXmlData.OwnerRoot = XML_OWNER_ROOT
            stPrivate.oXmlData.WithAttributes = False
            stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithoutOwner

            Try

                If _IsFilename Then
                    srOpen = New IO.StreamReader(Filename, oEncoding, True)
                    xRead = New Xml.XmlTextReader(srOpen)
                Else
                    srMemory = New IO.StringReader(Filename)
                    xRead = New Xml.XmlTextReader(srMemory)
                End If
                xRead.XmlResolver = Nothing

                Try

                    xRead.WhitespaceHandling = System.Xml.WhitespaceHandling.None

                    iLevel = -1

                    With xRead

                        Do While .Read

                            Select Case .NodeType

                                Case Xml.XmlNodeType.Element

                                    iLevel = iLevel + 1

                                    sData = .Name

                                    If bOwner Then
                                        ' Element names are never empty, so the first element
                                        ' always sets OwnerRoot and later elements are ignored.
                                        If sData = String.Empty = False Then
                                            bOwner = False
                                            stPrivate.oXmlData.OwnerRoot = sData
                                        End If
                                    End If

                                    If .HasAttributes Then
                                        If iLevel > 0 Then stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithOwner
                                        stPrivate.oXmlData.WithAttributes = True
                                        Exit Do
                                    End If

                                Case Xml.XmlNodeType.Text, Xml.XmlNodeType.CDATA

                                    If iLevel > 1 Then stPrivate.oXmlData.ReadMode = EnumXMLReadMode.WithOwner
                                    Exit Do

                                Case Xml.XmlNodeType.EndElement

                                    iLevel = iLevel - 1

                            End Select

                        Loop


                    End With

                Catch ex As Exception
                End Try
                xRead.Close()
            Catch ex As Exception
            End Try

            Try
                If Not srOpen Is Nothing Then
                    srOpen.Close()
                    srOpen.Dispose()
                End If
                If Not srMemory Is Nothing Then
                    srMemory.Close()
                    srMemory.Dispose()
                End If
            Catch ex As Exception
            End Try

            sData = Nothing
            srOpen = Nothing
            xRead = Nothing
            srMemory = Nothing

        End Sub

        ''' <summary>
        ''' Reads the attribute layout. The first element with attributes after an element end names
        ''' the section, and each later attributed element adds one detail per attribute, mapping
        ''' name to value. Example: &lt;Section name="Main"&gt;&lt;Item Port="80"
        ''' Host="h"/&gt;&lt;/Section&gt; gives Main with Port=80 and Host=h. Items must be
        ''' self-closing, since any EndElement closes the section. Returns True once any attributed
        ''' element is seen.
        ''' </summary>
        Private Function _Load_WithAttribute(ByVal Filename As String, ByVal oEncoding As System.Text.Encoding) As Boolean
            Dim sDataHeader As String = ""
            Dim bwithAttributes As Boolean
            Dim iCount As Integer
            Dim bFirst As Boolean
            Dim lValue As Long = -1

            Dim xRead As Xml.XmlTextReader = Nothing
            Dim srMemory As IO.StringReader = Nothing
            Dim srOpen As IO.StreamReader = Nothing

            Try
                If _IsFilename Then
                    srOpen = New IO.StreamReader(Filename, oEncoding, True)
                    xRead = New Xml.XmlTextReader(srOpen)
                Else
                    srMemory = New IO.StringReader(Filename)
                    xRead = New Xml.XmlTextReader(srMemory)
                End If
                xRead.XmlResolver = Nothing

                Try

                    Do While xRead.Read

                        Select Case xRead.NodeType

                            ' Closes the section: the header index goes back to -1, and the next
                            ' attributed element names a new section.
                            Case Xml.XmlNodeType.EndElement
                                lValue = -1
                                sDataHeader = ""
                                If iCount > 0 Then bwithAttributes = True
                                iCount = 0

                            Case Xml.XmlNodeType.Element
                                If xRead.HasAttributes Then
                                    'Got Header
                                    bwithAttributes = True
                                    iCount = iCount + 1
                                    bFirst = (iCount = 1)
                                    Do While xRead.MoveToNextAttribute
                                        If bFirst Then
                                            ' Every attribute of the naming element overwrites the
                                            ' name, so the last attribute's value is used.
                                            sDataHeader = xRead.Value
                                            lValue = -1
                                        Else
                                            RaiseEvent _evArrayInsert(sDataHeader, xRead.Name, xRead.Value, lValue, -1)
                                        End If

                                    Loop
                                End If


                        End Select

                    Loop

                Catch ex As Exception
                End Try

                xRead.Close()

            Catch ex As Exception
            End Try

            Try
                If Not srOpen Is Nothing Then
                    srOpen.Close()
                    srOpen.Dispose()
                End If
                If Not srMemory Is Nothing Then
                    srMemory.Close()
                    srMemory.Dispose()
                End If
            Catch ex As Exception
            End Try

            sDataHeader = Nothing
            xRead = Nothing
            srOpen = Nothing
            srMemory = Nothing

            Return bwithAttributes

        End Function

#End Region

    End Class

End Class
End Namespace
