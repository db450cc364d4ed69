' Turns an object graph into indented text: Reflect starts a recursive walk at depth 0, and
' ReflectInto writes one line per value, indented two spaces per level, then descends into
' enumerable items or into public instance fields and readable non-indexed properties. Simple
' values print through ToString, byte arrays by length only.
Imports System.Reflection
Imports System.Text

''' <summary>
''' Writes an object's public fields and properties as indented text for the log delegate.
''' Objects marked with IDoNotReflect are written by type name only.
''' </summary>
Public Class ObjectReflector
    ''' <summary>
    ''' Composite objects six levels below the root print only their type name, which also stops
    ''' reference cycles from recursing forever.
    ''' </summary>
    Private Const _MAXDEPTH As Integer = 6

    ''' <summary>
    ''' Marks types whose contents must not appear in logs.
    ''' </summary>
    Public Interface IDoNotReflect
    End Interface

    Public Shared Function Reflect(o As Object) As String
        Dim sb As New StringBuilder
        ReflectInto(sb, "", o, 0)
        Return sb.ToString()
    End Function

    Private Shared Sub ReflectInto(sb As StringBuilder, name As String, o As Object, depth As Integer)
        sb.Append(New String(" "c, depth * 2))
        ' The root call passes an empty name, so its line has no "name = " prefix.
        If name <> "" Then sb.Append(name).Append(" = ")
        If o Is Nothing Then
            sb.AppendLine("Nothing")
            Return
        End If
        Dim t As Type = o.GetType()
        ' This is checked first, so a marked collection is not walked either.
        If TypeOf o Is IDoNotReflect Then
            sb.AppendLine("[" & t.Name & "]")
        ElseIf t.IsPrimitive OrElse t.IsEnum OrElse TypeOf o Is String OrElse TypeOf o Is Decimal OrElse TypeOf o Is DateTime OrElse TypeOf o Is Guid OrElse TypeOf o Is Uri Then
            sb.AppendLine(o.ToString())
        ElseIf TypeOf o Is Byte() Then
            sb.AppendLine("Byte(" & DirectCast(o, Byte()).Length & ")")
        ElseIf depth >= _MAXDEPTH Then
            sb.AppendLine("[" & t.Name & "]")
        ElseIf TypeOf o Is IEnumerable Then
            sb.AppendLine("[" & t.Name & "]")
            Dim i As Integer = 0
            For Each item As Object In DirectCast(o, IEnumerable)
                ReflectInto(sb, "(" & i & ")", item, depth + 1)
                i += 1
            Next
        Else
            sb.AppendLine("[" & t.Name & "]")
            For Each fi As FieldInfo In t.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                ReflectInto(sb, fi.Name, fi.GetValue(o), depth + 1)
            Next
            For Each pi As PropertyInfo In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If pi.CanRead AndAlso pi.GetIndexParameters().Length = 0 Then
                    Dim value As Object
                    ' A throwing getter shows up as its exception type name instead of aborting
                    ' the whole dump.
                    Try
                        value = pi.GetValue(o)
                    Catch ex As Exception
                        value = "<" & ex.GetType().Name & ">"
                    End Try
                    ReflectInto(sb, pi.Name, value, depth + 1)
                End If
            Next
        End If
    End Sub
End Class
