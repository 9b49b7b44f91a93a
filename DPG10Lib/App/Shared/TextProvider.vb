Namespace App.Shared
''' <summary>
''' Held by RuntimeSettings.Texts and SystemHelpers.GetState; no member of it is called.
''' </summary>
Friend Class TextProvider
End Class
End Namespace
