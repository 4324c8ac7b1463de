Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Security
Public Class WebAuthSerializerJson
    Implements IWebAuthSerializer

    Public Sub New()
    End Sub

    ''/ Object

    Friend Function ReadAuthObject(ByVal authData As String) As IAuthData
        ' Expects the form TypeName{json}, as produced by WriteAuthObject. The name before the
        ' first brace is resolved in the same namespace as AuthDataNone.
        If String.IsNullOrEmpty(authData) Then Return Nothing
        Dim i = authData.IndexOf("{"c)
        ' No brace, or a brace at index 0 with no type name, gives Nothing.
        If i < 1 Then Return Nothing
        Dim t = New AuthDataNone
        Dim typeName = t.GetType.Namespace & "." & authData.Substring(0, i)
        Try
            ' An unknown name makes Type.GetType return Nothing. The serializer constructor then
            ' throws an ArgumentException-derived error, which is caught below and gives Nothing.
            Dim authType = Type.GetType(typeName)
            Return DirectCast(ReadObject(authData.Substring(i), authType), IAuthData)
        Catch ex As TargetInvocationException
        Catch ex As TypeLoadException
        Catch ex As IO.FileLoadException
        Catch ex As BadImageFormatException
        Catch ex As ArgumentException
        Catch ex As SerializationException
        End Try
        Return Nothing
    End Function

    Private Function IWebAuthSerializer_ReadObject(ByVal authData As String) As IAuthData Implements IWebAuthSerializer.ReadObject
        Return ReadAuthObject(authData)
    End Function

    Friend Function WriteAuthObject(ByVal authObject As Object) As String
        ' authObject must not be Nothing, since GetType is called on it. The short type name is
        ' prefixed and CR/LF are removed, so each object becomes one line that ReadAuthObject can
        ' split at the first brace.
        Dim type = authObject.GetType
        Return type.Name & WriteObject(authObject).Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")
    End Function

    Private Function IWebAuthSerializer_WriteObject(ByVal authObject As Object) As String Implements IWebAuthSerializer.WriteObject
        Return WriteAuthObject(authObject)
    End Function

    ''/ File

    Public Shared Function ReadObject(ByVal data As String, ByVal objectType As Type) As Object
        If String.IsNullOrEmpty(data) Then Return Nothing
        ' Text without a brace gives Nothing before any parsing. For array input, an empty "[]"
        ' therefore gives Nothing rather than an empty array.
        If Not data.Contains("{") Then Return Nothing
        Try
            Dim serializer As New DataContractJsonSerializer(objectType)
            Dim stream As System.IO.MemoryStream = Nothing
            Dim writer As System.IO.StreamWriter = Nothing
            Dim result As Object = Nothing
            Try
                stream = New System.IO.MemoryStream
                ' The text is written into memory through a StreamWriter and the stream is
                ' rewound, so the serializer reads it from the start.
                writer = New System.IO.StreamWriter(stream)
                writer.Write(data)
                writer.Flush()
                stream.Position = 0
                result = serializer.ReadObject(stream)
            Finally
                ' Closing the writer also closes the stream under it. The stream is closed on its
                ' own only when the writer was never created.
                If writer IsNot Nothing Then
                    writer.Close()
                ElseIf stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
            Return result
        Catch ex As TypeLoadException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As SerializationException
            Return Nothing
        End Try
    End Function

    Public Shared Function WriteObject(ByVal obj As Object) As String
        If obj Is Nothing Then Return Nothing
        Dim objectType As Type = obj.GetType
        Try
            ' Serializes by the object's runtime type, so an array of providers is written as a
            ' JSON array.
            Dim serializer As New DataContractJsonSerializer(objectType)
            Dim stream As System.IO.MemoryStream = Nothing
            Dim reader As System.IO.StreamReader = Nothing
            Dim result As String = Nothing
            Try
                stream = New System.IO.MemoryStream
                serializer.WriteObject(stream, obj)
                stream.Position = 0
                reader = New System.IO.StreamReader(stream)
                result = reader.ReadToEnd()
            Finally
                ' Closing the reader also closes the memory stream. A serialization error gives
                ' Nothing.
                If reader IsNot Nothing Then
                    reader.Close()
                ElseIf stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
            Return result
        Catch ex As SerializationException
            Return Nothing
        End Try
    End Function

End Class
