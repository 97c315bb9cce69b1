' Stands in for Microsoft.Health (HealthVault client): applications, people, records and items kept as XML files in a local folder.
Imports System.IO

Namespace Microsoft.Health

    ''' <summary>
    ''' The local store: HEALTHVAULT_STORE names its folder (default HealthVaultStore under the
    ''' user's application data). applications\{id}.xml lists the people and records that
    ''' authorized the application, people\{id}.xml names a person and the selected record, and
    ''' records\{id}\{item id}.xml holds one item each.
    ''' </summary>
    Friend Module HealthStore

        Friend Function Folder(ByVal ParamArray parts() As String) As String
            Dim root As String = Environment.GetEnvironmentVariable("HEALTHVAULT_STORE")
            If String.IsNullOrEmpty(root) Then root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "HealthVaultStore")
            Dim dir As String = Path.Combine({root}.Concat(parts).ToArray())
            Directory.CreateDirectory(dir)
            Return dir
        End Function

        Friend Function AppFile(ByVal appId As Guid) As String
            Return Path.Combine(Folder("applications"), appId.ToString() & ".xml")
        End Function

        ''' <summary>The authorizations of appId, each a (person, record) pair; none when the application doesn't exist.</summary>
        Friend Function Authorizations(ByVal appId As Guid) As List(Of Tuple(Of Guid, Guid))
            Dim list As New List(Of Tuple(Of Guid, Guid))
            If File.Exists(AppFile(appId)) Then
                For Each auth As XElement In XElement.Load(AppFile(appId)).Elements("authorization")
                    list.Add(Tuple.Create(CType(auth.Attribute("person"), Guid), CType(auth.Attribute("record"), Guid)))
                Next
            End If
            Return list
        End Function

        ''' <summary>Throws the service's access error unless personId authorized appId (for recordId, or any record when it is Empty).</summary>
        Friend Sub CheckAccess(ByVal appId As Guid, ByVal personId As Guid, ByVal recordId As Guid)
            If Not Authorizations(appId).Any(Function(a) a.Item1 = personId AndAlso (recordId = Guid.Empty OrElse a.Item2 = recordId)) Then
                Throw New HealthServiceException("Access denied: the application is not authorized for this person and record.")
            End If
        End Sub

        ''' <summary>
        ''' The person signed in on this machine (named as the Windows user), made with an empty
        ''' record the first time.
        ''' </summary>
        Friend Function LocalPerson() As XElement
            For Each f As String In Directory.GetFiles(Folder("people"), "*.xml")
                Dim p As XElement = XElement.Load(f)
                If CStr(p.Attribute("name")) = Environment.UserName Then Return p
            Next
            Dim person As New XElement("person", New XAttribute("id", Guid.NewGuid()), New XAttribute("name", Environment.UserName),
                                       New XAttribute("selected-record", Guid.NewGuid()))
            person.Save(Path.Combine(Folder("people"), CStr(person.Attribute("id")) & ".xml"))
            Return person
        End Function

        Friend Function RecordItems(ByVal recordId As Guid) As IEnumerable(Of XElement)
            Return Directory.GetFiles(Folder("records", recordId.ToString()), "*.xml").Select(Function(f) XElement.Load(f)).ToList()
        End Function

        Friend Sub SaveItem(ByVal recordId As Guid, ByVal item As HealthRecordItem)
            Dim id As Guid = Guid.NewGuid()
            Dim x As New XElement("item", New XAttribute("id", id), New XAttribute("type-id", item.ItemTypeId),
                                  New XAttribute("created", DateTime.Now), item.ToXml())
            x.Save(Path.Combine(Folder("records", recordId.ToString()), id.ToString() & ".xml"))
        End Sub

    End Module

    Public Class HealthServiceException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>What the service knows of a registered application instance.</summary>
    Public Class ApplicationInfo
        Friend Sub New()
        End Sub
    End Class

    ''' <summary>An item written to a record: the stored type id and its XML.</summary>
    Public MustInherit Class HealthRecordItem
        Friend MustOverride ReadOnly Property ItemTypeId As Guid
        Friend MustOverride Function ToXml() As XElement
    End Class

    Public Class HealthClientApplication
        Implements IDisposable

        Private ReadOnly appId As Guid
        Private ReadOnly masterId As Guid
        Private ReadOnly platform As Uri

        Private Sub New(ByVal applicationId As Guid, ByVal masterApplicationId As Guid, ByVal platformUrl As Uri)
            appId = applicationId
            masterId = masterApplicationId
            platform = platformUrl
        End Sub

        Public Shared Function Create(ByVal applicationId As Guid, ByVal masterApplicationId As Guid, ByVal shellUrl As Uri, ByVal platformUrl As Uri) As HealthClientApplication
            Return New HealthClientApplication(applicationId, masterApplicationId, platformUrl)
        End Function

        ''' <summary>Nothing until the application instance has been created.</summary>
        Public Function GetApplicationInfo() As ApplicationInfo
            If File.Exists(AppFile(appId)) Then Return New ApplicationInfo()
            Return Nothing
        End Function

        ''' <summary>Registers this application instance, then has the local person authorize it.</summary>
        Public Sub StartApplicationCreationProcess()
            Dim app As New XElement("application", New XAttribute("id", appId), New XAttribute("master-id", masterId),
                                    New XAttribute("platform", platform.ToString()), New XAttribute("created", DateTime.Now))
            app.Save(AppFile(appId))
            StartUserAuthorizationProcess()
        End Sub

        ''' <summary>
        ''' The browser step of the real service, granted at once: the local person authorizes this
        ''' application for the selected record, and the record gets its basic item if it has none.
        ''' </summary>
        Public Sub StartUserAuthorizationProcess()
            If GetApplicationInfo() Is Nothing Then Throw New HealthServiceException("Unknown application " & appId.ToString())
            Dim person As XElement = LocalPerson()
            Dim personId As Guid = CType(person.Attribute("id"), Guid)
            Dim recordId As Guid = CType(person.Attribute("selected-record"), Guid)
            If Not Authorizations(appId).Contains(Tuple.Create(personId, recordId)) Then
                Dim app As XElement = XElement.Load(AppFile(appId))
                app.Add(New XElement("authorization", New XAttribute("person", personId), New XAttribute("record", recordId)))
                app.Save(AppFile(appId))
            End If
            If Not RecordItems(recordId).Any(Function(i) CType(i.Attribute("type-id"), Guid) = ItemTypes.BasicV2.TypeId) Then
                SaveItem(recordId, New ItemTypes.BasicV2(CStr(person.Attribute("name"))))
            End If
        End Sub

        ''' <summary>The application's own connection, not acting for any person.</summary>
        Public ReadOnly Property ApplicationConnection As ApplicationConnection
            Get
                Return New ApplicationConnection(appId, Guid.Empty)
            End Get
        End Property

        Public Function CreateAuthorizedConnection(ByVal personId As Guid) As ApplicationConnection
            CheckAccess(appId, personId, Guid.Empty)
            Return New ApplicationConnection(appId, personId)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Nothing is held open between calls.
        End Sub
    End Class

    Public Class ApplicationConnection
        Friend ReadOnly AppId As Guid
        Friend ReadOnly PersonId As Guid

        Friend Sub New(ByVal applicationId As Guid, ByVal person As Guid)
            AppId = applicationId
            PersonId = person
        End Sub

        Public Function GetAuthorizedPeople() As IEnumerable(Of PersonInfo)
            Return Authorizations(AppId).Select(Function(a) New PersonInfo(a.Item1, New HealthRecordAccessor(New ApplicationConnection(AppId, a.Item1), a.Item2))).ToList()
        End Function

        Public Function GetVocabulary(ByVal name As String) As Vocabulary
            Return New Vocabulary(name)
        End Function
    End Class

    Public Class PersonInfo
        Public ReadOnly Property PersonId As Guid
        Public ReadOnly Property SelectedRecord As HealthRecordAccessor

        Friend Sub New(ByVal id As Guid, ByVal record As HealthRecordAccessor)
            PersonId = id
            SelectedRecord = record
        End Sub
    End Class

    Public Class HealthRecordAccessor
        Private ReadOnly conn As ApplicationConnection
        Public ReadOnly Property Id As Guid

        Public Sub New(ByVal connection As ApplicationConnection, ByVal recordId As Guid)
            conn = connection
            Id = recordId
        End Sub

        Public Function CreateSearcher() As HealthRecordSearcher
            Return New HealthRecordSearcher(Me)
        End Function

        Friend Function Items() As IEnumerable(Of XElement)
            CheckAccess(conn.AppId, conn.PersonId, Id)
            Return RecordItems(Id)
        End Function

        Public Sub NewItem(ByVal item As HealthRecordItem)
            CheckAccess(conn.AppId, conn.PersonId, Id)
            SaveItem(Id, item)
        End Sub

        ''' <summary>Takes back this application's access to the record for the connection's person.</summary>
        Public Sub RemoveApplicationAuthorization()
            CheckAccess(conn.AppId, conn.PersonId, Id)
            Dim app As XElement = XElement.Load(AppFile(conn.AppId))
            app.Elements("authorization").Where(Function(a) CType(a.Attribute("person"), Guid) = conn.PersonId AndAlso CType(a.Attribute("record"), Guid) = Id).Remove()
            app.Save(AppFile(conn.AppId))
        End Sub
    End Class

    Public Class HealthRecordFilter
        Friend ReadOnly TypeId As Guid
        Public Sub New(ByVal typeId As Guid)
            Me.TypeId = typeId
        End Sub
    End Class

    Public Class HealthRecordItemCollection
        Private ReadOnly items As List(Of XElement)
        Friend Sub New(ByVal found As IEnumerable(Of XElement))
            items = found.ToList()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
    End Class

    Public Class HealthRecordSearcher
        Private ReadOnly record As HealthRecordAccessor
        Public ReadOnly Property Filters As New List(Of HealthRecordFilter)

        Friend Sub New(ByVal accessor As HealthRecordAccessor)
            record = accessor
        End Sub

        ''' <summary>One collection per filter, in the order the filters were added.</summary>
        Public Function GetMatchingItems() As IList(Of HealthRecordItemCollection)
            Dim all As IEnumerable(Of XElement) = record.Items()
            Return Filters.Select(Function(f) New HealthRecordItemCollection(all.Where(Function(i) CType(i.Attribute("type-id"), Guid) = f.TypeId))).ToList()
        End Function
    End Class

    Public Class VocabularyItem
        Public ReadOnly Property Value As String
        Public ReadOnly Property DisplayText As String
        Public ReadOnly Property VocabularyName As String
        Public ReadOnly Property Family As String
        Public ReadOnly Property Version As String

        Friend Sub New(ByVal code As String, ByVal text As String, ByVal vocab As String)
            Value = code
            DisplayText = text
            VocabularyName = vocab
            Family = "local"
            Version = "1"
        End Sub
    End Class

    ''' <summary>The service's code lists; this store knows the body composition measurement names.</summary>
    Public Class Vocabulary
        Private ReadOnly items As New Dictionary(Of String, VocabularyItem)

        Friend Sub New(ByVal name As String)
            If name <> "body-composition-measurement-names" Then Throw New HealthServiceException("Unknown vocabulary " & name)
            For Each code As String In {"bone-mass", "fat-mass", "fat-percent", "water-mass", "water-percent"}
                items(code) = New VocabularyItem(code, StrConv(code.Replace("-", " "), VbStrConv.ProperCase), name)
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal code As String) As VocabularyItem
            Get
                Return items(code)
            End Get
        End Property
    End Class

End Namespace
