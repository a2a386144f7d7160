' Assembles one XML configuration document from an open repository connection: server, license,
' repository, connection and feature-right facts, the content of a single global configuration
' document, and the data profile documents stored beside it. Build drives the steps in order:
' FindGlobalConfiguration locates the global document, FindScreenConfigurations searches its
' folder for profiles, and CreateXmlDocument builds the tree. Stored files are decoded to text and
' parsed into fragments without their declaration. Profiles also have folder, template, field and
' volume references resolved against the database. Build records its duration in TimeElapsed and
' disposes the search and global document on every path.
Option Explicit On 

Imports System.Text
Imports System.Xml
Imports AFWS21.Lfi
Imports LFSO80Lib

Namespace Affinity

  ''' <summary>
  ''' Builds an Affinity Integrator configuration
  ''' </summary>
  ''' <remarks></remarks>
  Friend Class ConfigurationBuilder20
    ''' <summary>
    ''' Encoding whose web name is written into the output declaration; Reset sets UTF-8 and the
    ''' Encoding setter refuses Nothing, so it is never Nothing.
    ''' </summary>
    Private m_enc As Encoding
    ''' <summary>
    ''' Seconds taken by the last successful Build; it is cleared at the start of each Build, so it
    ''' reads 0 after a failed one.
    ''' </summary>
    Private m_dTimer As Double

    ' -------------------------------------------------------------------------
    ' Constructors
    ' -------------------------------------------------------------------------
    Public Sub New()
      MyBase.New()
      Reset()
    End Sub


    ''' <summary>
    ''' Restores the defaults the constructor applies: UTF-8 output encoding and a zero elapsed
    ''' time. It does not touch the global configuration ID cached in Session.
    ''' </summary>
    Public Sub Reset()
      m_dTimer = 0
      m_enc = Encoding.UTF8
    End Sub
    ''' <summary>
    ''' Creates an XmlDocumentFragment from the given configuration
    ''' </summary>
    ''' <remarks>This method expects the given configuration to be valid, i.e. it must have a declaration. 
    ''' Otherwise, it will be unable to create a fragment and return nothing</remarks>
    Private Function CfgCreateFragment(ByVal xdc As XmlDocument, ByVal sXml As String) As XmlDocumentFragment
      ' The fragment is created by the target document so its nodes can later be appended into
      ' that document without importing them.
      Dim xfr As XmlDocumentFragment = xdc.CreateDocumentFragment()
      Try
        ' Parses the text with the owner document's settings; malformed XML throws here, and the
        ' method then answers Nothing instead of raising.
        xfr.InnerXml = sXml

        ' I know that I built the configuration and always added a declaration. It is thereore expected that the 
        ' first child is always a DeclarationNode. However, defensive programming constructs should always check
        ' and act appropriately to avoid weird behaviors, thus

        If xfr.FirstChild.NodeType = XmlNodeType.XmlDeclaration Then
          xfr.RemoveChild(xfr.FirstChild)
        End If
        Return xfr

      Catch ex As Exception
        Return Nothing
      End Try

    End Function

    '-----------------------------------------------------------------------
    ' Returns the configuration referred to by the given context
    ' as a string
    '-----------------------------------------------------------------------
    Private Function CfgToString(ByVal doc As LFDocument) As String

      ' Returns Nothing both when the document has no electronic file and when its file holds zero
      ' bytes; CreateXmlDocument skips such profiles.
      Dim lee As LFElectFile = doc.ElectFile
      If lee.IsEmpty Then Return Nothing

      Dim res As String
      Dim at As LFElectFileReadStream = lee.ReadStream
      ' The stream is opened before DataLength is read. The empty-file exit closes it itself
      ' because it returns before the Try whose Finally closes it otherwise.
      at.Open()

      If at.DataLength = 0 Then
        at.Close()
        Return Nothing
      End If

      ' The whole file is read in one call. CInt throws OverflowException for lengths above
      ' Integer.MaxValue. The stream is closed whether reading and decoding succeed or throw.
      Try
        Dim barray() As Byte = CType(at.ReadData(CInt(at.DataLength)), Byte())

        ' Bytes FF FE mark UTF-16 little-endian. Those two bytes are skipped, so a 10-byte file
        ' decodes 8 bytes; a one-byte file is UTF-8.
        If (barray.Length > 1 AndAlso barray(0) = &HFF AndAlso barray(1) = &HFE) Then

          ' Unicode
          res = System.Text.Encoding.Unicode.GetString(barray, 2, CInt(at.DataLength - 2))
        Else

          ' UTF-8
          res = System.Text.Encoding.UTF8.GetString(barray, 0, CInt(at.DataLength))
        End If
      Finally
        at.Close()
      End Try
      Return res

    End Function



    '-----------------------------------------------------------------------
    ' Returns true if the given XML fragment represents a valid data
    ' profile configuration; false otherwise.
    ' xfr		- the fragment
    ' sProfileId	- the new profile ID
    ' db			- the database object
    '-----------------------------------------------------------------------

    Private Function CfgUpdateDataProfile( _
      ByVal xfr As XmlDocumentFragment, _
      ByVal sProfileId As String, _
      ByVal db As LFDatabase _
      ) As Boolean

      Dim cltf As ILFCollection = Nothing
      Dim clvo As ILFCollection = Nothing
      Try
        Dim xel As XmlElement
        ' The fragment's top element must be root; if it is absent the cast yields Nothing,
        ' SetAttribute throws, and the profile is rejected with False. The id attribute receives
        ' the profile document's name.
        xel = CType(xfr.SelectSingleNode("root"), XmlElement)
        xel.SetAttribute("id", sProfileId)

        ' Each reference element is optional. Folder lookups in CfgUpdateDataProfileEntry rethrow
        ' their errors, so an unknown folder or ID rejects the whole profile.
        xel = CType(xfr.SelectSingleNode("root/search_parameters/s_folder"), XmlElement)
        If xel IsNot Nothing Then CfgUpdateDataProfileEntry(xel, db)

        xel = CType(xfr.SelectSingleNode("root/import_parameters/i_target_folder"), XmlElement)
        If xel IsNot Nothing Then CfgUpdateDataProfileEntry(xel, db)

        ' Template problems, such as a missing template_id or an unknown template name, likewise
        ' end in False.
        xel = CType(xfr.SelectSingleNode("root/search_parameters/template"), XmlElement)
        If xel IsNot Nothing Then CfgUpdateDataProfileTemplate(xel, db)

        xel = CType(xfr.SelectSingleNode("root/import_parameters/template"), XmlElement)
        If xel IsNot Nothing Then CfgUpdateDataProfileTemplate(xel, db)

        ' Volume references never reject a profile: CfgUpdateDataProfileVolume drops an
        ' unresolvable element instead.
        xel = CType(xfr.SelectSingleNode("root/import_parameters/i_volume"), XmlElement)
        If xel IsNot Nothing Then CfgUpdateDataProfileVolume(xel, db)
        xel = CType(xfr.SelectSingleNode("root/search_parameters/s_volume"), XmlElement)
        If xel IsNot Nothing Then CfgUpdateDataProfileVolume(xel, db)

        Return True

      Catch ex As Exception
        ' Any failure returns False; the partly rewritten fragment is then discarded, because
        ' CreateXmlDocument appends only fragments that pass.
        Return False

      Finally

        If cltf IsNot Nothing Then
          cltf.Dispose()
          cltf = Nothing
        End If

        If clvo IsNot Nothing Then
          clvo.Dispose()
          clvo = Nothing
        End If

      End Try

    End Function

    ''' <summary>
    ''' Resolves a folder element against the database. Numeric text is an entry ID and is replaced
    ''' by that entry's full path; other text is taken as a path and kept. Either way the element
    ''' gains guid and lfid attributes, so &lt;s_folder&gt;42&lt;/s_folder&gt; ends with lfid="42"
    ''' and the full path of entry 42 as its text. The looked-up entry is disposed here, and errors
    ''' go back to CfgUpdateDataProfile.
    ''' </summary>
    Private Sub CfgUpdateDataProfileEntry(ByVal xelMe As XmlElement, _
      ByVal db As LFDatabase _
    )

      Dim ee As ILFEntry
      Try
        Dim id As Integer
        If Integer.TryParse(xelMe.InnerText, id) Then

          ' id is a parseable integer and is intended to be a database ID

          ee = db.GetEntryByID(id)
          xelMe.InnerText = ee.FullPath
        Else

          ' id is not a parseable integer and is intended to be a foldername

          ee = db.GetEntryByPath(xelMe.InnerText)
        End If

        xelMe.SetAttribute("guid", ee.EntryGUID)
        xelMe.SetAttribute("lfid", ee.ID.ToString)

      Catch ex As Exception
        Throw
      Finally

        If ee IsNot Nothing Then
          ee.Dispose()
          ee = Nothing
        End If

      End Try

    End Sub

    ''' <summary>
    ''' Adds a template_name element right after template_id and normalises template_id to a number.
    ''' Integer 0 or the text {none} in any case both mean no template: template_id becomes 0, the
    ''' name is {none}, and template fields are left untouched. Any other number is looked up by ID;
    ''' any other text is looked up by name, after which template_id holds that template's ID. A
    ''' missing template_id throws, which rejects the profile.
    ''' </summary>
    Private Sub CfgUpdateDataProfileTemplate(ByVal xelMe As XmlElement, _
      ByVal db As LFDatabase _
    )
      Dim xelTemplate As XmlElement
      Dim tlf As LFTemplateField
      Dim tmp As LFTemplate

      xelTemplate = CType(xelMe.SelectSingleNode("template_id"), XmlElement)
      If xelTemplate Is Nothing Then
        Throw New InvalidOperationException _
        ("ConfigurationBuilder: Template configuration does not contain a template_id element.")
      End If
      Dim xelTemplateName As XmlElement = _
      CType(xelMe.InsertAfter(xelMe.OwnerDocument.CreateElement("template_name"), xelTemplate), _
      XmlElement)

      Dim id As Integer

      If Integer.TryParse(xelTemplate.InnerText, id) Then
        If id = 0 Then
          xelTemplateName.InnerText = "{none}"
        Else
          tmp = db.GetTemplateByID(id)
          xelTemplateName.InnerText = tmp.Name
        End If
      Else
        If xelTemplate.InnerText.ToLower = "{none}" Then
          xelTemplate.InnerText = "0"
          xelTemplateName.InnerText = "{none}"
        Else
          tmp = db.GetTemplateByName(xelTemplate.InnerText)
          xelTemplate.InnerText = tmp.ID.ToString
          xelTemplateName.InnerText = tmp.Name
        End If
      End If

      ' tmp is set only when a real template was looked up, so fields are resolved only then.
      ' Numeric tf_id values are looked up across the database by ID. Text values are looked up
      ' within this template and rewritten to the field's numeric ID.
      If tmp IsNot Nothing Then
        ' The // step matches tf_id elements at any depth under template_fields.
        Dim xnlTemplateFields As XmlNodeList = _
        xelMe.SelectNodes("template_fields//tf_id")

        Dim xn As XmlNode
        For Each xn In xnlTemplateFields
          xelTemplate = CType(xn, XmlElement)
          xelTemplateName = _
          xelTemplate.OwnerDocument.CreateElement("tf_name")

          ' Each new tf_name goes right after its tf_id under the same parent, so every pair stays
          ' adjacent.
          xelTemplate.ParentNode.InsertAfter(xelTemplateName, xelTemplate)
          If Integer.TryParse(xelTemplate.InnerText, id) Then
            tlf = db.GetTemplateFieldByID(id)
            xelTemplateName.InnerText = tlf.Name
          Else
            tlf = tmp.ItemByName(xelTemplate.InnerText)
            xelTemplate.InnerText = tlf.ID.ToString
            xelTemplateName.InnerText = tlf.Name
          End If
        Next
        tmp = Nothing
        tlf = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Resolves a volume element by numeric ID or by name, replacing its text with the volume name
    ''' and adding an lfid attribute. When the volume has a source logical volume, that volume's
    ''' name and ID are written instead. Any failure removes the element from its parent rather than
    ''' propagating, so the profile is kept without it.
    ''' </summary>
    Private Sub CfgUpdateDataProfileVolume(ByVal xelMe As XmlElement, _
      ByVal db As LFDatabase _
    )
      Try
        Dim id As Integer
        Dim vo As LFVolume

        If Integer.TryParse(xelMe.InnerText, id) Then
          vo = db.GetVolumeByID(id)
        Else
          vo = db.GetVolumeByName(xelMe.InnerText)
        End If

        If Not vo.SourceLogicalVolume Is Nothing Then vo = vo.SourceLogicalVolume

        xelMe.InnerText = vo.Name
        xelMe.SetAttribute("lfid", vo.ID.ToString)

      Catch ex As Exception
        xelMe.ParentNode.RemoveChild(xelMe)
      End Try
    End Sub
    '-----------------------------------------------------------------------
    ' Creates an XmlDocument containing the XML for the given connection
    ' cxn		- the ldms connection
    ' docGc	- the global configuration to use
    ' srch	- the search criteria
    '-----------------------------------------------------------------------
    Private Function CreateXmlDocument( _
    ByVal cxn As Connection _
    , ByVal docGc As LFDocument _
    , ByVal srch As ILFSearch _
    ) As XmlDocument
      ' Builds the whole output tree under one configuration element, in this order: session
      ' facts, global_config, then data_profiles. Each fact becomes a single text node inside its
      ' own element.
      Dim db As LFDatabase = cxn.Database
      Dim lfc As LFConnection = db.CurrentConnection
      Dim srv As LFServer = db.Server
      ' The declaration names m_enc by its web name, utf-8 by default. The document is returned
      ' unsaved, so the bytes it is eventually written in depend on whoever saves it.
      Dim xedc As New XmlDocument
      ' Fragments parsed against this document keep whitespace text nodes instead of dropping
      ' them.
      xedc.PreserveWhitespace = True

      ' declaration

      xedc.AppendChild( _
      xedc.CreateXmlDeclaration("1.0" _
      , m_enc.WebName _
      , Nothing _
      ) _
      )

      ' configuration

      Dim xelConf As XmlElement = CType(xedc.AppendChild( _
      xedc.CreateElement("configuration") _
      ), XmlElement _
      ) 'configuration

      '------------------------------
      ' create session information
      ' session
      '		server
      '			name
      '			company
      '			is_standalone
      '			listening_port
      '			notification_port
      '			product_id
      '			serial
      '			version (string)
      '			license
      '				flexible_license
      '				full_connections
      '				named_user_connections
      '				retrieval_connections
      '			repository
      '				name
      '				guid
      '				path
      '			connection
      '				id
      '				sid
      '				guid
      '				license_type 
      '				user_id
      '				user_name
      '				user_os_name
      '				trustee_type
      '				feature_rights	
      '					delete
      '					import
      '					process
      '					scan
      '					search 

      ' session
      Dim xedList As XmlElement = CType(xelConf.AppendChild( _
      xedc.CreateElement("session") _
      ), XmlElement) 'session

      ' server
      xedList = CType(xedList.AppendChild( _
      xedc.CreateElement("server") _
      ), XmlElement) 'server


      ' xedList tracks the current parent while xed is the leaf just added. Descending sets
      ' xedList to a new child and climbing uses ParentNode, so the climbs must match the descents
      ' exactly or later sections land under the wrong element.
      Dim xed As XmlElement = CType(xedList.AppendChild( _
      xedc.CreateElement("name") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(srv.Name) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("company") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(srv.Company) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("is_standalone") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CType(srv.IsStandalone, String)) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("listening_port") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CType(srv.ListeningPort, String)) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("notification_port") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CType(srv.NotificationPort, String)) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("product_id") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CType(srv.ProductID, String)) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("serial") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(srv.Serial) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("version") _
      ), XmlElement)
      xed.AppendChild( _
       xedc.CreateTextNode(srv.Version) _
      )

      ' license is nested inside server; the ParentNode step that follows climbs back to server
      ' before repository is added.
      xedList = CType(xedList.AppendChild( _
     xedc.CreateElement("license") _
     ), XmlElement)

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("flexible_license") _
      ), XmlElement)
      xed.AppendChild( _
            xedc.CreateTextNode(CType(srv.FlexibleLic, String)) _
      )

      xed = CType(xedList.AppendChild( _
        xedc.CreateElement("full_connections") _
      ), XmlElement)
      xed.AppendChild( _
          xedc.CreateTextNode(CType(srv.FullConnectionsAllowed, String)) _
      )

      xed = CType(xedList.AppendChild( _
        xedc.CreateElement("named_user_connections") _
      ), XmlElement)
      xed.AppendChild( _
          xedc.CreateTextNode(CType(srv.NamedUserConnectionsAllowed, String)) _
      )

      xed = CType(xedList.AppendChild( _
        xedc.CreateElement("retrieval_connections") _
      ), XmlElement)
      xed.AppendChild( _
          xedc.CreateTextNode(CType(srv.RetrievalConnectionsAllowed, String)) _
      )

      xedList = CType(xedList.ParentNode, XmlElement)

      xedList = CType(xedList.AppendChild( _
      xedc.CreateElement("repository") _
      ), XmlElement)
      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("name") _
      ), XmlElement)
      xed.AppendChild( _
        xedc.CreateTextNode(db.Name) _
      )


      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("guid") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(db.GUID) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("path") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(db.Path) _
      )


      ' repository
      xedList = CType(xedList.ParentNode, XmlElement)

      ' connection
      xedList = CType(xedList.AppendChild( _
      xedc.CreateElement("connection") _
      ), XmlElement)
      ' connection, like license and repository, sits under server, and feature_rights sits under
      ' connection; the four ParentNode steps after the feature rights climb back to
      ' configuration.
      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("id") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.ID)) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("sid") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(lfc.SID) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("guid") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(lfc.GUID) _
      )


      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("license_type") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.LicenseType)) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("user_id") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.UserID)) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("user_name") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(lfc.UserName) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("user_os_name") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(lfc.OSUserName) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("trustee_type") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.TrusteeType)) _
      )

      ' feature rights

      xedList = CType(xedList.AppendChild( _
      xedc.CreateElement("feature_rights") _
      ), XmlElement)
      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("delete") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.HasFeatureRight(Feature_Right.LFFEATURERIGHT_DELETE))) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("import") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.HasFeatureRight(Feature_Right.LFFEATURERIGHT_IMPORT))) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("process") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.HasFeatureRight(Feature_Right.LFFEATURERIGHT_PROCESS))) _
      )

      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("scan") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.HasFeatureRight(Feature_Right.LFFEATURERIGHT_SCAN))) _
      )
      xed = CType(xedList.AppendChild( _
      xedc.CreateElement("search") _
      ), XmlElement)
      xed.AppendChild( _
      xedc.CreateTextNode(CStr(lfc.HasFeatureRight(Feature_Right.LFFEATURERIGHT_SEARCH))) _
      )
      ' feature_rights 
      xedList = CType(xedList.ParentNode, XmlElement)

      ' connection
      xedList = CType(xedList.ParentNode, XmlElement)

      ' server
      xedList = CType(xedList.ParentNode, XmlElement)

      ' session
      xedList = CType(xedList.ParentNode, XmlElement)


      ' global_config

      xedList = CType(xedList.AppendChild( _
      xedc.CreateElement("global_config") _
      ), XmlElement)
      ' The global configuration is required: empty or malformed content yields a Nothing fragment
      ' and the exception below.
      Dim sXml As String = CfgToString(docGc)
      Dim xfrXml As XmlDocumentFragment = CfgCreateFragment(xedc, sXml)
      If xfrXml Is Nothing Then
        Throw New InvalidOperationException("The global configuration content is invalid.")
      End If
      ' Appending the fragment moves its nodes under global_config and leaves the fragment empty.
      xedList.AppendChild( _
      xfrXml _
      )

      ' global_config
      xedList = CType(xedList.ParentNode, XmlElement)

      ' data_profiles
      xedList = CType(xedList.AppendChild( _
      xedc.CreateElement("data_profiles") _
      ), XmlElement)

      ' The hits come from the search started in FindScreenConfigurations, which already waited
      ' for the search to finish.
      Dim colHits As ILFCollection = srch.GetSearchHits()
      Dim doc As LFDocument
      Dim hit As ILFSearchHit

      For Each hit In colHits
        doc = CType(hit.Entry, LFDocument)

        ' Profiles with no file, an empty file, unparsable XML or a rejected reference are skipped
        ' without an error. Only those passing CfgUpdateDataProfile become data_profile elements,
        ' with their document's name as the root id.
        sXml = CfgToString(doc)

        If Not String.IsNullOrEmpty(sXml) Then
          xfrXml = CfgCreateFragment(xedc, sXml)

          If xfrXml IsNot Nothing AndAlso CfgUpdateDataProfile(xfrXml, doc.Name, db) Then

            xed = CType(xedList.AppendChild( _
            xedc.CreateElement("data_profile") _
            ), XmlElement)

            xed.AppendChild(xfrXml)
          End If


        End If

        ' Every hit's document is released, with or without a file.
        doc.Dispose()

      Next
      ' The hit collection is released here; the search itself is disposed by Build.
      colHits.Dispose()
      Return xedc
    End Function

    ' -------------------------------------------------------------------------
    ' Encoding
    '
    ' Get/Sets the output encoding.
    '
    ' Throws 
    '		ArgumentNullException if the value is null
    ' -------------------------------------------------------------------------

    Public Property Encoding() As Encoding
      Get
        Return m_enc
      End Get
      Set(ByVal Value As Encoding)
        ' Only the encoding name in the declaration depends on this value.
        If Value Is Nothing Then Throw New ArgumentNullException("Encoding")
        m_enc = Value
      End Set
    End Property

    '-----------------------------------------------------------------------
    ' Finds the global configuration document
    '-----------------------------------------------------------------------
    Private Function FindGlobalConfiguration(ByVal db As LFDatabase) As ILFDocument

      Dim docGc As LFDocument
      Try
        ' The cached ID is tried first, and the entry counts only if its name equals
        ' __DNA_GLOBAL_CFG_20, ignoring case. A mismatch clears the cache. Any lookup exception is
        ' swallowed, so both cases fall through to a full search.
        If Session.GlobalConfigurationEntryId <> 0 Then
          docGc = CType(db.GetEntryByID(Session.GlobalConfigurationEntryId), LFDocument)
          If String.Compare(docGc.Name, "__DNA_GLOBAL_CFG_20", True) = 0 Then
            Return docGc
          Else

            ' Apparently ID has changed, forcing new search

            docGc.Dispose()
            docGc = Nothing
            Session.GlobalConfigurationEntryId = 0
          End If
        End If
      Catch ex As Exception
        If docGc IsNot Nothing Then
          docGc.Dispose()
          docGc = Nothing
        End If
      End Try

      ' insure that the global configuration is in the docbase root

      Dim srchGc As LFSearch
      Dim cltGc As ILFCollection

      Try
        ' The search must yield exactly one document. None or several throw ApplicationException,
        ' which propagates to Build. Shortcuts are excluded because a shortcut carries the same
        ' name and would add a second hit.
        srchGc = CType(db.CreateSearch(), LFSearch)


        ' if we search for the folder, remember that a shortcut has the same name

        srchGc.Command = "{LF:Name=""__DNA_GLOBAL_CFG_20"", Type=DB} & {LF:Ext=""dna_cfg""}"
        srchGc.IncludeShortcut = False
        srchGc.BeginSearch(True) ' wait for search end
        cltGc = srchGc.GetSearchHits()
        Select Case cltGc.Count
          Case 1
            Exit Select
          Case 0
            Throw New ApplicationException("The global configuration file '__DNA_GLOBAL_CFG_20' could not be found.")
          Case Else
            Throw New ApplicationException("Multiple global configuration files named '__DNA_GLOBAL_CFG_20' were " _
            & "found in the repository. Only one configuration file is allowed in the repository to avoid errors " _
            & "or unexpected results.")
        End Select

        ' store the id so we don't do this again
        docGc = CType(cltGc(1).Entry, LFDocument)
        ' The collection is one-based, so index 1 is the single hit. Its ID is cached in the
        ' Shared Session field for later calls from any instance. The caller owns the returned
        ' document and disposes it.
        Session.GlobalConfigurationEntryId = docGc.ID
        Return docGc
      Catch ex As Exception
        Throw
      Finally
        If cltGc IsNot Nothing Then
          cltGc.Dispose()
        End If
        If srchGc IsNot Nothing Then
          srchGc.Dispose()
        End If
      End Try
    End Function

    '-------------------------------------------------------------------------
    ' Executes the search needed to gather all the data profiles
    '-------------------------------------------------------------------------
    Private Function FindScreenConfigurations(ByVal docGc As LFDocument) As ILFSearch
      ' Looks only in the folder holding the global configuration, without subfolders, for
      ' documents with the dna_ie extension, and waits for the search to finish. The open search
      ' is returned for CreateXmlDocument to read and for Build to dispose. On failure it is
      ' disposed here before the exception is rethrown.
      Dim srch As LFSearch
      Try


        srch = CType(docGc.Database.CreateSearch(), LFSearch)


        srch.Command = "{LF:Lookin=""" & docGc.ParentFolder.FullPath & """, Subfolders=N} & {LF:Ext=""dna_ie""}"
        srch.IncludeShortcut = False
        srch.BeginSearch(True)
        Return srch


      Catch ex As Exception
        If srch IsNot Nothing Then
          srch.Dispose()
        End If
        Throw
      End Try
    End Function

    ' -------------------------------------------------------------------------
    ' Read-only properties
    ' -------------------------------------------------------------------------
    Public ReadOnly Property TimeElapsed() As Double
      Get
        Return m_dTimer
      End Get
    End Property

    ' -------------------------------------------------------------------------
    ' Methods
    ' -------------------------------------------------------------------------

    Public Function Build(ByVal cxn As Connection) As XmlDocument
      ' Cleared before validation, so TimeElapsed is 0 whenever Build throws, including for a null
      ' or closed connection.
      m_dTimer = 0

      If cxn Is Nothing Then Throw New ArgumentNullException("Connection")

      If Not cxn.IsOpen Then
        Throw New InvalidOperationException("The operation cannot be performed when the connection is closed.")
      End If

      Dim docGc As LFDocument
      Dim srch As ILFSearch
      ' Timer gives seconds since midnight. Example: a start at 86390 and an end at 5 give (5 -
      ' 86390 + 86400) Mod 86400 = 15.
      Dim dTime As Double = Timer
      Try

        ' Order matters: the profile search is scoped to the global configuration's folder, and
        ' CreateXmlDocument reads both results.
        docGc = CType(FindGlobalConfiguration(cxn.Database), LFDocument)
        srch = FindScreenConfigurations(docGc)
        Build = CreateXmlDocument(cxn, docGc, srch)
        ' Reached only when every step above succeeded.
        ' Timer restarts at midnight, so a build that runs past it adds the day's 86400 seconds.
        m_dTimer = (Timer - dTime + 86400) Mod 86400 ' only successful if no exception.

      Catch ex As Exception
        Throw
      Finally
        ' Disposal errors are swallowed so they cannot replace the built document or the original
        ' exception.
        Try
          If srch IsNot Nothing Then srch.Dispose()

          If docGc IsNot Nothing Then docGc.Dispose()
        Catch ex As Exception
        End Try
      End Try
    End Function

  End Class

  ''' <summary>
  ''' Process-wide cache of the global configuration entry ID, shared by all builders; 0 means
  ''' unknown and forces a search.
  ''' </summary>
  Friend Class Session

    Public Shared GlobalConfigurationEntryId As Integer

  End Class

End Namespace
