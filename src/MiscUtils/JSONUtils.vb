' Wraps Json.NET and installs one settings object as the static JsonConvert.DefaultSettings. Any
' JsonConvert call made without its own settings then uses these, including the Serialize and
' Deserialize methods here.
Imports Newtonsoft.Json

Namespace MiscUtils
Public Class JSONUtils
    Private _defaultSerializerSettings As New JsonSerializerSettings With {
        .PreserveReferencesHandling = PreserveReferencesHandling.None,
        .Formatting = Formatting.Indented
    }

    Sub New()
        ' The lambda reads the field each time it is called, so a later replacement of
        ' _defaultSerializerSettings takes effect.
        JsonConvert.DefaultSettings = Function() _defaultSerializerSettings
    End Sub

    Public Sub SetDefaultSerialzerSettings(settings As JsonSerializerSettings)
        _defaultSerializerSettings = settings
        JsonConvert.DefaultSettings = Function() _defaultSerializerSettings
    End Sub

    Friend Sub RefreshSerializerSettings()
        ' Changes the current settings object in place, even when it is one handed in through
        ' SetDefaultSerialzerSettings.
        _defaultSerializerSettings.Formatting = Formatting.Indented
        JsonConvert.DefaultSettings = Function() _defaultSerializerSettings
    End Sub

    Public Function Deserialize(Of T)(value As String) As T
        Return JsonConvert.DeserializeObject(Of T)(value)
    End Function

    Public Function Deserialize(value As String) As Object
        Return JsonConvert.DeserializeObject(value)
    End Function

    Public Function Serialize(o As Object) As String
        Return JsonConvert.SerializeObject(o)
    End Function

    ''' <summary>
    ''' Relies on late binding: jsonObj is indexed by field name and the hit's value member is read,
    ''' as with a Json.NET JObject. A missing field returns defaultValue.
    ''' </summary>
    Public Function getValue(Of T)(jsonObj As Object, fldName As String, Optional defaultValue As Object = Nothing) As T
        If jsonObj(fldName) Is Nothing Then
            Return defaultValue
        End If
        Return jsonObj(fldName).value
    End Function

End Class
End Namespace
