Imports Microsoft.Win32

Namespace Tools.FileAssociationTools

    ''' <summary>
    ''' Registers a file type for the current user, under HKEY_CURRENT_USER\Software\Classes, so
    ''' that opening a file of that extension starts this program with the file.
    ''' </summary>
    Public NotInheritable Class FileAssociation

        ''' <param name="Extension">The extension without its dot, e.g. "001".</param>
        ''' <param name="ClassName">The class the extension points to.</param>
        ''' <param name="Description">The class's description.</param>
        ''' <param name="TypeName">The class's friendly type name.</param>
        ''' <param name="IconIndex">The index of this program's icon that files of the type show.</param>
        ''' <param name="VerbName">The verb's key, made the class's default verb.</param>
        ''' <param name="VerbText">What the verb shows in the file's menu.</param>
        Public Shared Sub AssociationFile(ByVal Extension As String, ByVal ClassName As String,
                                          ByVal Description As String, ByVal TypeName As String,
                                          ByVal IconIndex As Integer, ByVal VerbName As String,
                                          ByVal VerbText As String)
            Dim Program As String = GetType(FileAssociation).Assembly.Location
            Dim ClassKey As String = "HKEY_CURRENT_USER\Software\Classes\" & ClassName
            Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\." & Extension, "", ClassName)
            Registry.SetValue(ClassKey, "", Description)
            Registry.SetValue(ClassKey, "FriendlyTypeName", TypeName)
            Registry.SetValue(ClassKey & "\DefaultIcon", "", """" & Program & """," & IconIndex)
            Registry.SetValue(ClassKey & "\shell", "", VerbName)
            Registry.SetValue(ClassKey & "\shell\" & VerbName, "", VerbText)
            ' %1 stays unquoted: Window_Loaded takes the whole raw command line as the path, so
            ' quotes would keep IO.File.Exists from finding the file.
            Registry.SetValue(ClassKey & "\shell\" & VerbName & "\command", "", """" & Program & """ %1")
        End Sub

        Private Sub New()
        End Sub
    End Class

End Namespace
