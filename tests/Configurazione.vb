Imports System.Reflection

''' <summary>
''' Under Mono, the first ElneTec.Service (System.Web.Services) replaces ConfigurationManager's
''' configuration system with the web one, and AppSettings then comes back empty. Test classes that
''' call the proxy inherit this: each test puts the application configuration back when it ends.
''' </summary>
Public MustInherit Class ConfigurazioneRipristinata
    Implements IDisposable
    Private Shared ReadOnly campo As FieldInfo = GetType(Configuration.ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
    Private Shared ReadOnly originale As Object = campo?.GetValue(Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        campo?.SetValue(Nothing, originale)
    End Sub
End Class
