''' <summary>
''' IModel gives every model an integer Id and a string Key, and IModelStore looks models up by
''' either one, singly or in batches, with Invalidate to drop whatever the store holds.
''' IModelProvider hands out one typed store per model type and saves or deletes models. Each save
''' or delete comes with or without ModelActionArgs and returns either Object or a TResult chosen by
''' the caller.
''' </summary>
Public Interface IModel
    Property Id As Integer
    ReadOnly Property Key As String
End Interface

Public Interface IModelProvider
    ReadOnly Property DomainId As Integer
    Function Store(Of TModel As {IModel})() As IModelStore(Of TModel)

    Function Save(Of TModel As {IModel})(model As TModel) As Object
    Function Save(Of TModel As {IModel})(model As TModel, params As ModelActionArgs) As Object
    Function Save(Of TModel As {IModel}, TResult)(model As TModel) As TResult
    Function Save(Of TModel As {IModel}, TResult)(model As TModel, params As ModelActionArgs) As TResult

    Function Delete(Of TModel As {IModel})(model As TModel) As Object
    Function Delete(Of TModel As {IModel})(model As TModel, params As ModelActionArgs) As Object
    Function Delete(Of TModel As {IModel}, TResult)(model As TModel) As TResult
    Function Delete(Of TModel As {IModel}, TResult)(model As TModel, params As ModelActionArgs) As TResult
End Interface

Public Interface IModelStore(Of TModel As IModel)
    Function Find(id As Integer) As TModel
    ''' <summary>
    ''' Nullable overload, so callers holding an Integer? can pass it directly without unwrapping it
    ''' first.
    ''' </summary>
    Function Find(id As Integer?) As TModel
    Function Find(ids As IEnumerable(Of Integer)) As List(Of TModel)

    Function Find(key As String) As TModel
    Function Find(keys As IEnumerable(Of String)) As List(Of TModel)

    Sub Invalidate()
End Interface
