' Declares uxtheme functions and reports whether visual styles apply to this application.
' App_ThemesEnabled is True only when themes are active on the system and the application is
' themed. DeactivateWindowTheme calls SetWindowTheme with single-space names by default, the usual
' way to turn a window's visual styles off.
Imports System.Runtime.InteropServices

Module m_Theme

    Declare Function IsThemeActive Lib "uxtheme.dll" () As Boolean
    Declare Function IsAppThemed Lib "uxtheme.dll" () As Boolean
    Declare Unicode Function SetWindowTheme Lib "uxtheme.dll" (ByVal hWnd As IntPtr,
                                                       ByVal pszSubAppName As String,
                                                       ByVal pszSubIdList As String) As Integer
    Declare Unicode Function DeactivateWindowTheme Lib "uxtheme.dll" Alias "SetWindowTheme" (ByVal hwnd As IntPtr,
                                                   Optional ByVal pszSubAppName As String = " ",
                                                   Optional ByVal pszSubIdList As String = " ") As Integer

    Public Function App_ThemesEnabled() As Boolean

        If IsThemeActive() = False Then Return False
        If IsAppThemed() = False Then Return False
        Return True

    End Function

End Module
