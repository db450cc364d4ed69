' Gives callers one entry point for reading, saving and deleting the configuration models of a
' single domain through a ClientProxy. Store hands out one lazily built ModelStore per model type,
' each wrapping a proxy fetch that runs only when its Items are first read. Save and Delete pick
' the matching proxy call by exact type. They then invalidate that type's store if one exists, so
' the next read fetches fresh data. All of them share the domain number fixed at construction.
' Local events are mapped by reflection between LocalEventItem and EventItem, because the proxy's
' local-event calls take and return EventItem.
Imports System.Reflection

Public Class ModelProvider
    Implements IModelProvider

#Region " Properties "

    Private _DomainID As Integer
    Public ReadOnly Property DomainId() As Integer Implements IModelProvider.DomainId
        Get
            Return _DomainID
        End Get
    End Property

    Private _Proxy As ClientProxy
    ''' <summary>
    ''' Holds one store per model type, boxed as Object because the stores differ in their generic
    ''' argument; Store casts back on the way out.
    ''' </summary>
    Private _Stores As Dictionary(Of Type, Object)

#End Region

#Region " Constructor "

    ''' <summary>
    ''' The domain number is fixed here, and every domain-scoped fetch, save and delete uses it;
    ''' nothing in this class changes it afterwards.
    ''' </summary>
    Public Sub New(proxy As ClientProxy, domainId As Integer)
        _Stores = New Dictionary(Of Type, Object)
        _Proxy = proxy
        _DomainID = domainId
    End Sub

#End Region

#Region " Public Overrides "

    ''' <summary>
    ''' Creates the store for TModel on first request and returns the cached one afterwards. No
    ''' proxy call happens here, only inside the stored lambda when the store's Items are read.
    ''' DomainItem and TSItem fetch without a domain number. A type with no case, such as
    ''' AutoScanScheduleItem or a subclass of a listed type, throws before anything is added.
    ''' </summary>
    Public Function Store(Of TModel As {IModel})() As IModelStore(Of TModel) Implements IModelProvider.Store
        Dim modelType As Type = GetType(TModel)

        If (Not _Stores.ContainsKey(modelType)) Then

            Select Case True
                Case IsEqualType(Of TModel, AreaChangeItem)()
                    _Stores(modelType) = New ModelStore(Of AreaChangeItem)(Function() _Proxy.getAreachangeList(_DomainID))

                Case IsEqualType(Of TModel, AreaItem)()
                    _Stores(modelType) = New ModelStore(Of AreaItem)(Function() _Proxy.getAreaList(_DomainID))

                Case IsEqualType(Of TModel, AutoReportItem)()
                    _Stores(modelType) = New ModelStore(Of AutoReportItem)(Function() _Proxy.getAutoReportList(_DomainID))

                Case IsEqualType(Of TModel, CancellationReasonMappingItem)()
                    _Stores(modelType) = New ModelStore(Of CancellationReasonMappingItem)(Function() _Proxy.GetCancellationReasonMappingList(_DomainID))

                Case IsEqualType(Of TModel, DomainItem)()
                    _Stores(modelType) = New ModelStore(Of DomainItem)(Function() _Proxy.GetDomainList())

                Case IsEqualType(Of TModel, LocalEventItem)()
                    ' Local events go through GetLocalEvents, so the proxy's EventItem results
                    ' arrive as LocalEventItem.
                    _Stores(modelType) = New ModelStore(Of LocalEventItem)(AddressOf GetLocalEvents)

                Case IsEqualType(Of TModel, EventItem)()
                    _Stores(modelType) = New ModelStore(Of EventItem)(Function() _Proxy.GetEventList(False, _DomainID, False))

                Case IsEqualType(Of TModel, MediaItem)()
                    _Stores(modelType) = New ModelStore(Of MediaItem)(Function() _Proxy.GetMediaList(_DomainID))

                Case IsEqualType(Of TModel, RuleSetItem)()
                    _Stores(modelType) = New ModelStore(Of RuleSetItem)(Function() _Proxy.GetRulesetList(_DomainID))

                Case IsEqualType(Of TModel, FeedbackRuleSet.FeedbackRuleItem)()
                    _Stores(modelType) = New ModelStore(Of FeedbackRuleSet.FeedbackRuleItem)(Function() _Proxy.GetFeedbackRuleList(_DomainID).FeedbackRuleList)

                Case IsEqualType(Of TModel, ScanExceptionItem)()
                    _Stores(modelType) = New ModelStore(Of ScanExceptionItem)(Function() _Proxy.GetScanExceptionList(_DomainID))

                Case IsEqualType(Of TModel, TerminalConfigItem)()
                    _Stores(modelType) = New ModelStore(Of TerminalConfigItem)(Function() _Proxy.getTerminalConfigList(_DomainID))

                Case IsEqualType(Of TModel, TerminalItem)()
                    _Stores(modelType) = New ModelStore(Of TerminalItem)(Function() _Proxy.getTerminalList(_DomainID))

                Case IsEqualType(Of TModel, TSItem)()
                    _Stores(modelType) = New ModelStore(Of TSItem)(Function() _Proxy.GetTSList())

                Case IsEqualType(Of TModel, DomainTSLinkItem)()
                    _Stores(modelType) = New ModelStore(Of DomainTSLinkItem)(Function() _Proxy.getTSLinkList(_DomainID, False))

                Case IsEqualType(Of TModel, UserItem)()
                    _Stores(modelType) = New ModelStore(Of UserItem)(Function() _Proxy.getUserList(_DomainID))

                Case IsEqualType(Of TModel, UserRoleItem)()
                    _Stores(modelType) = New ModelStore(Of UserRoleItem)(Function() _Proxy.getuserRoleList(_DomainID))

                Case IsEqualType(Of TModel, VenueItem)()
                    _Stores(modelType) = New ModelStore(Of VenueItem)(Function() _Proxy.GetVenueList(_DomainID, False))

                Case IsEqualType(Of TModel, CustomerIssueItem)()
                    ' This store never calls the proxy; it returns a fixed one-item list built
                    ' here. Save and Delete for this type just report True.
                    _Stores(modelType) = New ModelStore(Of CustomerIssueItem)(Function() New List(Of CustomerIssueItem) From {New CustomerIssueItem With {.Id = 1, .Title = "An example issue", .Summary = "This is an example customer care issue."}})

                Case Else
                    ThrowUnknownModelTypeException()
            End Select
        End If

        ' The cast holds because each case stores a ModelStore whose type argument is exactly
        ' TModel.
        Return DirectCast(_Stores(modelType), IModelStore(Of TModel))
    End Function

    ''' <summary>
    ''' The overloads without TResult return Object, and those without args pass Nothing, which the
    ''' full Save replaces with default flags.
    ''' </summary>
    Public Function Save(Of TModel As {IModel})(model As TModel) As Object Implements IModelProvider.Save
        Return Save(Of TModel, Object)(model)
    End Function

    Public Function Save(Of TModel As {IModel})(model As TModel, args As ModelActionArgs) As Object Implements IModelProvider.Save
        Return Save(Of TModel, Object)(model, args)
    End Function

    Public Function Save(Of TModel As {IModel}, TResult)(model As TModel) As TResult Implements IModelProvider.Save
        Return Save(Of TModel, TResult)(model, Nothing)
    End Function

    ''' <summary>
    ''' Throws on a null model, unlike Delete, which returns Nothing. The result is whatever the
    ''' proxy call returned, handed back only if it is a TResult and otherwise the default. For
    ''' example, Save(Of AreaItem, Boolean) yields False when the proxy returns Nothing or a
    ''' non-Boolean. VenueItem has a store but no case here, so it throws.
    ''' </summary>
    Public Function Save(Of TModel As {IModel}, TResult)(model As TModel, args As ModelActionArgs) As TResult Implements IModelProvider.Save
        If (model Is Nothing) Then Throw New ArgumentNullException()
        If (args Is Nothing) Then args = New ModelActionArgs()

        Dim item As Object = model
        Dim successful As Object = Nothing

        ' Any DBDomainItem model is stamped with this provider's domain before saving, overwriting
        ' the value on the caller's own object. For AreaChangeItem and AreaItem this also changes
        ' DomainID.
        If (GetType(DBDomainItem).IsAssignableFrom(GetType(TModel))) Then DirectCast(item, DBDomainItem).OVDomainID = _DomainID

        Select Case True
            Case IsEqualType(Of TModel, AreaChangeItem)()
                successful = _Proxy.insupdAreaChange(item)
            Case IsEqualType(Of TModel, AreaItem)()
                successful = _Proxy.insupdArea(item)
            Case IsEqualType(Of TModel, AutoReportItem)()
                successful = _Proxy.insupdAutoReport(item)
            Case IsEqualType(Of TModel, AutoScanScheduleItem)()
                successful = _Proxy.insupdAutoScanSchedule(item)
            Case IsEqualType(Of TModel, CancellationReasonMappingItem)()
                ' ApplyMappingsNow here and FetchEventsNow below are the only flags Save reads;
                ' the other types ignore args.
                successful = _Proxy.InsupdCancellationReasonMapping(item, args.ApplyMappingsNow)
            Case IsEqualType(Of TModel, DomainItem)()
                successful = _Proxy.insUpdDomain(item, False, False)
            Case IsEqualType(Of TModel, LocalEventItem)()
                successful = InsUpdLocalEvent(item)
            Case IsEqualType(Of TModel, EventItem)()
                successful = _Proxy.InsUpdEvent(item, args.FetchEventsNow, _DomainID, False, False, False)
            Case IsEqualType(Of TModel, MediaItem)()
                successful = _Proxy.InsUpdMedia(item)
            Case IsEqualType(Of TModel, RuleSetItem)()
                successful = _Proxy.insupdRuleset(item)
            Case IsEqualType(Of TModel, FeedbackRuleSet.FeedbackRuleItem)()
                ' Feedback rules are saved as a whole list. The current list is fetched, any rule
                ' with the same Id is removed, the model is appended, and the full list is written
                ' back, so an edited rule moves to the end.
                Dim feedbackRuleset = DirectCast(item, FeedbackRuleSet.FeedbackRuleItem)
                Dim feedbackRuleList = _Proxy.GetFeedbackRuleList(_DomainID)
                feedbackRuleList.FeedbackRuleList.RemoveAll(Function(rule) rule.Id = feedbackRuleset.Id)
                feedbackRuleList.FeedbackRuleList.Add(feedbackRuleset)
                successful = _Proxy.InsupdFeedbackRuleList(_DomainID, feedbackRuleList)
            Case IsEqualType(Of TModel, ScanExceptionItem)()
                successful = _Proxy.InsupdScanException(item)
            Case IsEqualType(Of TModel, TerminalConfigItem)()
                successful = _Proxy.insupdTerminalConfig(item)
            Case IsEqualType(Of TModel, TerminalItem)()
                successful = _Proxy.insUpdTerminal(item)
            Case IsEqualType(Of TModel, TSItem)()
                successful = _Proxy.InsUpdTS(item)
            Case IsEqualType(Of TModel, UserItem)()
                successful = _Proxy.InsUpdUser(item, False)
            Case IsEqualType(Of TModel, UserRoleItem)()
                successful = _Proxy.InsUpduserRole(item)
            Case IsEqualType(Of TModel, CustomerIssueItem)()
                successful = True
            Case Else
                ThrowUnknownModelTypeException()
        End Select

        ' Only a store that already exists is invalidated. Calling Store unconditionally would
        ' build one, or throw for a type without a store case such as AutoScanScheduleItem.
        If (_Stores.ContainsKey(GetType(TModel))) Then
            Store(Of TModel)().Invalidate()
        End If

        ' TypeOf on Nothing is False, so a proxy result of Nothing always ends in the Return
        ' Nothing below.
        If (TypeOf (successful) Is TResult) Then
            Return DirectCast(successful, TResult)
        End If

        Return Nothing
    End Function

    Public Function Delete(Of TModel As {IModel})(model As TModel) As Object Implements IModelProvider.Delete
        Return Delete(Of TModel, Object)(model)
    End Function

    Public Function Delete(Of TModel As {IModel})(model As TModel, args As ModelActionArgs) As Object Implements IModelProvider.Delete
        Return Delete(Of TModel, Object)(model, args)
    End Function

    Public Function Delete(Of TModel As {IModel}, TResult)(model As TModel) As TResult Implements IModelProvider.Delete
        Return Delete(Of TModel, TResult)(model, Nothing)
    End Function

    ''' <summary>
    ''' Mirrors Save, but returns Nothing for a null model and does not stamp the domain. Most cases
    ''' pass only model.Id. TerminalItem passes the whole object, DomainItem and TSItem pass no
    ''' domain number, and LocalEventItem passes 0 as its second argument.
    ''' </summary>
    Public Function Delete(Of TModel As {IModel}, TResult)(model As TModel, args As ModelActionArgs) As TResult Implements IModelProvider.Delete
        If (model Is Nothing) Then Return Nothing
        If (args Is Nothing) Then args = New ModelActionArgs()

        Dim item As Object = model
        Dim successful As Object = Nothing

        Select Case True
            Case IsEqualType(Of TModel, AreaChangeItem)()
                successful = _Proxy.deleteAreaChange(_DomainID, model.Id)
            Case IsEqualType(Of TModel, AreaItem)()
                successful = _Proxy.deleteArea(_DomainID, model.Id)
            Case IsEqualType(Of TModel, AutoReportItem)()
                successful = _Proxy.deleteAutoReport(_DomainID, model.Id)
            Case IsEqualType(Of TModel, AutoScanScheduleItem)()
                successful = _Proxy.deleteAutoScanSchedule(_DomainID, model.Id)
            Case IsEqualType(Of TModel, CancellationReasonMappingItem)()
                successful = _Proxy.DeleteCancellationReasonMapping(_DomainID, model.Id, args.ApplyMappingsNow)
            Case IsEqualType(Of TModel, DomainItem)()
                successful = _Proxy.deleteDomain(model.Id)
            Case IsEqualType(Of TModel, LocalEventItem)()
                successful = _Proxy.deleteLocalEvent(model.Id, 0)
            Case IsEqualType(Of TModel, EventItem)()
                successful = _Proxy.DeleteEvent(model.Id, _DomainID)
            Case IsEqualType(Of TModel, MediaItem)()
                successful = _Proxy.DeleteMedia(_DomainID, model.Id)
            Case IsEqualType(Of TModel, RuleSetItem)()
                successful = _Proxy.deleteRuleset(_DomainID, model.Id)
            Case IsEqualType(Of TModel, FeedbackRuleSet.FeedbackRuleItem)()
                ' Deleting a feedback rule rewrites the whole list without any rule sharing its
                ' Id. If none matches, the unchanged list is still written back.
                Dim feedbackRuleset = DirectCast(item, FeedbackRuleSet.FeedbackRuleItem)
                Dim feedbackRuleList = _Proxy.GetFeedbackRuleList(_DomainID)

                feedbackRuleList.FeedbackRuleList.RemoveAll(Function(rule) rule.Id = feedbackRuleset.Id)
                successful = _Proxy.InsupdFeedbackRuleList(_DomainID, feedbackRuleList)
            Case IsEqualType(Of TModel, ScanExceptionItem)()
                successful = _Proxy.DeleteScanException(_DomainID, model.Id)
            Case IsEqualType(Of TModel, TerminalConfigItem)()
                successful = _Proxy.deleteTerminalConfig(_DomainID, model.Id)
            Case IsEqualType(Of TModel, TerminalItem)()
                successful = _Proxy.deleteTerminal(_DomainID, item)
            Case IsEqualType(Of TModel, TSItem)()
                successful = _Proxy.DeleteTS(model.Id)
            Case IsEqualType(Of TModel, UserItem)()
                successful = _Proxy.DeleteUser(_DomainID, model.Id)
            Case IsEqualType(Of TModel, UserRoleItem)()
                successful = _Proxy.DeleteuserRole(_DomainID, model.Id)
            Case IsEqualType(Of TModel, CustomerIssueItem)()
                successful = True
            Case Else
                ThrowUnknownModelTypeException()
        End Select

        If (_Stores.ContainsKey(GetType(TModel))) Then
            Store(Of TModel)().Invalidate()
        End If

        If (TypeOf (successful) Is TResult) Then
            Return DirectCast(successful, TResult)
        End If

        Return Nothing
    End Function

#End Region

#Region " Utilities "

    ''' <summary>
    ''' Compares exact types, not assignability, so a subclass never matches its base type's case
    ''' and the order of the cases does not matter.
    ''' </summary>
    Protected Shared Function IsEqualType(Of TModel1, TModel2)() As Boolean
        Return (GetType(TModel1) Is GetType(TModel2))
    End Function

    ''' <summary>
    ''' Raised by Store, Save and Delete for a type without a case. Because it throws, no store is
    ''' created or invalidated for that type.
    ''' </summary>
    Protected Shared Sub ThrowUnknownModelTypeException()
        Throw New NotImplementedException("Unknown model type")
    End Sub

#End Region

    ''' <summary>
    ''' Fetches with 0 as the argument and copies each EventItem into a new LocalEventItem via
    ''' MapModel, so the list holds new objects rather than the proxy's.
    ''' </summary>
    Private Function GetLocalEvents() As List(Of LocalEventItem)
        Dim events As List(Of EventItem) = _Proxy.GetLocalEventList(0)
        Return events.Select(Function(e As EventItem) MapModel(Of EventItem, LocalEventItem)(e)).ToList()
    End Function

    ''' <summary>
    ''' The proxy call's result is not used; this returns True whenever the call completes without
    ''' an exception.
    ''' </summary>
    Private Function InsUpdLocalEvent(model As LocalEventItem) As Boolean
        Dim evtItem As EventItem = MapModel(Of LocalEventItem, EventItem)(model)

        _Proxy.insUpdLocalEvent(evtItem)
        Return True
    End Function

    ''' <summary>
    ''' Copies, by name, every readable property of TSource onto the same-named writable property of
    ''' a new TTarget, skipping read-only target properties. Values are assigned as they are, so
    ''' reference-type properties end up shared between source and target.
    ''' </summary>
    Private Shared Function MapModel(Of TSource, TTarget As New)(model As TSource) As TTarget
        Dim target As New TTarget
        Dim sourcePropInfo As PropertyInfo() = GetType(TSource).GetProperties()

        For Each propInfo As PropertyInfo In sourcePropInfo
            If Not propInfo.CanRead Then
                Continue For
            End If

            Dim targetPropInfo As PropertyInfo = GetType(TTarget).GetProperty(propInfo.Name)

            If Not targetPropInfo.CanWrite Then
                Continue For
            End If

            Dim value As Object = propInfo.GetValue(model, Nothing)
            targetPropInfo.SetValue(target, value, Nothing)
        Next

        Return target
    End Function


End Class
