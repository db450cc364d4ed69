''' <summary>
''' Caches one list of models, loaded by a supplied function on first use, and answers lookups by
''' integer Id or string Key from it. Invalidate drops the list, so the next lookup calls the
''' function again.
''' </summary>
Public Class ModelStore(Of TModel As {IModel})
    Implements IModelStore(Of TModel)

#Region " Properties "

    Private _ModelsFn As Func(Of List(Of TModel))
    Private _Models As List(Of TModel)
    ''' <summary>
    ''' The same list object is returned each time, so changes to it alter the cache. If the
    ''' function returns Nothing, nothing is cached and the next read calls it again.
    ''' </summary>
    Public ReadOnly Property Items As List(Of TModel)
        Get
            If (_Models Is Nothing) Then
                _Models = _ModelsFn()
            End If

            Return _Models
        End Get
    End Property

#End Region

#Region " Constructor "

    Public Sub New(modelsFn As Func(Of List(Of TModel)))
        If (modelsFn Is Nothing) Then
            Throw New ArgumentNullException()
        End If

        _ModelsFn = modelsFn
    End Sub

#End Region

#Region " Public Overrides "

    Public Function Find(id As Integer) As TModel Implements IModelStore(Of TModel).Find
        Return Items.Find(Function(model As TModel) model.Id = id)
    End Function

    Public Function Find(id As Integer?) As TModel Implements IModelStore(Of TModel).Find
        If (Not id.HasValue) Then
            Return Nothing
        End If

        Return Find(id.Value)
    End Function

    ''' <summary>
    ''' A null collection gives an empty list. Otherwise each model whose Id is in ids is returned
    ''' in stored order; for example, ids {3, 1} over models 1, 2, 3 returns 1 then 3.
    ''' </summary>
    Public Function Find(ids As IEnumerable(Of Integer)) As List(Of TModel) Implements IModelStore(Of TModel).Find
        If (ids IsNot Nothing) Then
            Return Items.FindAll(Function(model As TModel) ids.Contains(model.Id)).ToList()
        End If

        Return New List(Of TModel)()
    End Function

    Public Function Find(key As String) As TModel Implements IModelStore(Of TModel).Find
        Return Items.Find(Function(model As TModel) (model.Key = key))
    End Function

    Public Function Find(keys As IEnumerable(Of String)) As List(Of TModel) Implements IModelStore(Of TModel).Find
        If (keys IsNot Nothing) Then
            Return Items.FindAll(Function(model As TModel) keys.Contains(model.Key)).ToList()
        End If

        Return New List(Of TModel)()
    End Function

    Public Sub Invalidate() Implements IModelStore(Of TModel).Invalidate
        _Models = Nothing
    End Sub

#End Region

End Class
