Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Both load and save route the file name through ensureDefaultExtension and share one
''' binder-restricted formatter, so any name can be saved and reloaded under the same rule.
''' </summary>
Public Module ResourceFileIO
    ''' <summary>
    ''' Adding this suffix in both directions means a name given with or without it reaches the same
    ''' file.
    ''' </summary>
    Private DEFAULT_EXTENSION As Object = ".xav"
    ''' <summary>
    ''' One formatter is shared by every call, and its binder limits which types deserialization may
    ''' build.
    ''' </summary>
    Private formatter As New BinaryFormatter() With {.Binder = New KnownTypesBinder()}

    ''' <summary>
    ''' The Using block closes the stream even when Deserialize throws, for example with the
    ''' binder's SerializationException for an unlisted type.
    ''' </summary>
    Public Function LoadObject(ByVal fileName As String) As Object
        Using fileStream As FileStream = File.OpenRead(ensureDefaultExtension(fileName))
            LoadObject = formatter.Deserialize(fileStream)
        End Using
    End Function

    ''' <summary>
    ''' File.Create overwrites any existing file of that name, so a save replaces the file rather
    ''' than adding to it.
    ''' </summary>
    Public Sub SaveObject(ByVal obj As Object, ByVal fileName As String)
        Using fileStream As FileStream = File.Create(ensureDefaultExtension(fileName))
            formatter.Serialize(fileStream, obj)
        End Using
    End Sub

    Private Function ensureDefaultExtension(ByVal filename As String) As String
        ' For example, "report" becomes "report.xav" and "report.xav" stays as it is; a name
        ' shorter than the suffix, such as "ab", makes Right return the whole name, so it becomes
        ' "ab.xav".
        If Right(filename, Len(DEFAULT_EXTENSION)) <> DEFAULT_EXTENSION Then
            ensureDefaultExtension = filename & DEFAULT_EXTENSION
        Else
            ensureDefaultExtension = filename
        End If
    End Function

    ''' <summary>
    ''' Lets a formatter build only the program's own types, plain values and generic collections of them,
    ''' so a file that names any other type is refused instead of being built while it loads.
    ''' </summary>
    Friend Class KnownTypesBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' The type is resolved exactly as the stream names it. An unresolvable or unlisted
            ' type stops the load with its name as the message.
            Dim found As Type = Type.GetType(typeName & ", " & assemblyName)
            If found Is Nothing OrElse Not isKnown(found) Then Throw New SerializationException(typeName)
            Return found
        End Function

        Private Shared Function isKnown(ByVal t As Type) As Boolean
            ' An array is judged by its element type, so String() passes and nested arrays
            ' recurse.
            If t.IsArray Then Return isKnown(t.GetElementType())
            If t.IsGenericType Then
                Dim definition As Type = t.GetGenericTypeDefinition()
                ' For example, List(Of String) passes, but Dictionary(Of String, Object) fails
                ' because Object meets none of the non-generic tests.
                Return (definition.Namespace = "System.Collections.Generic" OrElse definition Is GetType(Nullable(Of ))) AndAlso
                    t.GetGenericArguments().All(AddressOf isKnown)
            End If
            Dim ownName As String = GetType(ResourceFileIO).Assembly.GetName().Name
            ' A non-generic type passes if it is a primitive, an enum or one of the five listed
            ' types, or if it is defined in this assembly or in any assembly referencing it.
            Return t.IsPrimitive OrElse t.IsEnum OrElse {GetType(String), GetType(Decimal), GetType(DateTime), GetType(TimeSpan), GetType(Guid)}.Contains(t) OrElse
                t.Assembly.GetName().Name = ownName OrElse t.Assembly.GetReferencedAssemblies().Any(Function(a) a.Name = ownName)
        End Function
    End Class
End Module
