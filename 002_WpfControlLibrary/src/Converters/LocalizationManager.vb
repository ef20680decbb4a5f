Imports System.Globalization
Imports System.Resources
Imports System.Threading

Namespace Converters
Public Module LocalizationManager

    Public Event LanguageChanged As Action

    ''' <summary>
    ''' Texts come from the WpfControlLibrary.Resource resources embedded in this assembly.
    ''' </summary>
    Private ReadOnly resourceManager As New ResourceManager("WpfControlLibrary.Resource", GetType(LocalizationManager).Assembly)

    Public Sub ChangeCulture(cultureCode As String)

        ' Change the current thread's UI culture
        Dim culture As New CultureInfo(cultureCode)

        ' Change digits
        ' The number format is cloned and given the digits 0 to 9 as native digits; the culture's
        ' other number settings stay as they are.
        Dim format As NumberFormatInfo = culture.NumberFormat.Clone()
        format.NativeDigits = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9"}
        culture.NumberFormat = format


        ' Only the calling thread's UI culture changes; CurrentCulture and other threads keep
        ' theirs.
        Thread.CurrentThread.CurrentUICulture = culture

        ' Notify language changed
        RaiseEvent LanguageChanged()
    End Sub

    Public Function GetString(key As String) As String
        Dim value As String = resourceManager.GetString(key, CultureInfo.CurrentUICulture)

        ' A missing key shows the key itself rather than an empty text.
        If value Is Nothing Then
            Return key
        End If

        Return value
    End Function

End Module
End Namespace
