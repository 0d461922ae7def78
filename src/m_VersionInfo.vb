''' <summary>
''' Reads the version resource of a file on disk and returns the version as a dotted string.
''' </summary>
Module m_VersionInfo

#Region "FUNCTIONS"

#Region "GetFileVersionOnly"
    '=============================================================================================================
    ' GetFileVersionOnly
    '=============================================================================================================
    ' Purpose: Takes a file path and retrieves the version information embedded in tab general of the file properties
    '             Displaying only the version number in Major.Minor.Private format and without product name
    ' ------------------------------------------------------------------------------------------------------------
    ' Parameters:
    '   file_name As String Full path to the to the file that we want to get the version from
    '  eg: Dim s_version As String = GetFileVersionOnly("C:\Program Files (x86)\Internet Explorer\ie9props.propdesc")
    '  This will return: 9.0.16421
    '  Due to limitations in beta versions of .NET 2.0 and observed behavior occurring in later non-beta versions, the 
    '  default constructor creates a FileVersionInfo with null values. To use GetVersionInfo to generate a FileVersionInfo 
    '  for a file, you must explicitly initialize the object 
    '=============================================================================================================
    Public Function GetFileVersionOnly(ByVal file_name As String) As String
        ' The result stays empty when the file does not exist, so a missing path returns "" rather
        ' than a version.
        Dim s_version As String = ""
        'If you use a relative path, the path is treated as relative to the primary application directory, 
        'unless you set the legacyFileVersionBehavior property to false in the application's configuration file.
        If IO.File.Exists(file_name) Then
            Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(file_name)
            If myFileVersionInfo IsNot Nothing Then
                ' The build part is skipped and only major, minor and private are joined. A file
                ' versioned 9.0.1234.16421 yields "9.0.16421".
                s_version = myFileVersionInfo.FileMajorPart.ToString & "." & myFileVersionInfo.FileMinorPart.ToString & "." & myFileVersionInfo.FilePrivatePart.ToString
            End If
        End If
        Return s_version
    End Function
#End Region

#End Region
End Module
