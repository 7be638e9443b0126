Option Explicit

''' <summary>
''' Registry checks for x_frmMain.
''' </summary>
Module bsRegistry

    ''' <summary>
    ''' The registry hive a key is looked up in.
    ''' </summary>
    Public Enum RegType
        CLASSESROOT
    End Enum

    ''' <summary>
    ''' True when psKey exists under the hive; CLASSESROOT is HKEY_CLASSES_ROOT.
    ''' </summary>
    Public Function DoesKeyExist(ByVal pRegType As RegType, ByVal psKey As String) As Boolean
        Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(psKey)
            Return regKey IsNot Nothing
        End Using
    End Function

End Module
