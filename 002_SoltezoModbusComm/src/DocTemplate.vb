''' <summary>
''' Reads the XML documents that ship in the DTM's install folder beside its DLL.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class DocTemplate

    ''' <summary>
    ''' The text of the install folder's file of this name.
    ''' </summary>
    Friend Shared Function ReadXmlTextFile(ByVal fileName As String) As String
        Return System.IO.File.ReadAllText(SharedResource.installPath & fileName)
    End Function

End Class
