Option Strict On
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Exceptions thrown by a <see cref="RegistryHelper"/>.
''' </summary>
Public Class RegistryHelperException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

''' <summary>
''' A utility class that provides methods to read and write registry values 
''' to a common key under HKEY_CURRENT_USER.
''' </summary>
''' <remarks>
''' HKEY_LOCAL_MACHINE is used as a fallback if HKEY_CURRENT_USER can not be opened.
''' </remarks>
Public Class RegistryHelper

    Public Const SERVICE_SUB_KEY_NAME As String _
        = "Software\Cadworks Software\CustomWorks 6\Service"


    ''' <summary>
    ''' Get a subkey from the specified root hive.
    ''' This function will throw <see cref="RegistryHelperException"/> 
    ''' if the subkey can not be opened.
    ''' The caller of this function must close the key.
    ''' </summary>
    Private Shared Function GetRegistryKey(ByVal subkeyName As String, _
                                          ByVal root As RegistryKey, _
                                          Optional ByVal writeAccess As Boolean = False) As RegistryKey
        ' The private overload opens the key from the given root. The caller owns the returned
        ' key.
        Dim subkey As RegistryKey = Nothing
        Try
            If writeAccess Then
                subkey = root.OpenSubKey(subkeyName, True)
            Else
                subkey = root.OpenSubKey(subkeyName)
            End If


            ' OpenSubKey returns Nothing for a missing key, and that case is turned into an
            ' exception here.
            If subkey Is Nothing Then

                Dim errorMessage As New StringBuilder
                errorMessage.AppendLine(String.Format("Could not read registry key: {0}\{1}", _
                                                      "HKEY_CURRENT_USER", subkeyName))
                Throw New RegistryHelperException(errorMessage.ToString())
            End If
        Catch exception As Exception
            Dim errorText As New StringBuilder
            errorText.AppendLine(String.Format("Exception while reading registry key: {0}\{1}", _
                                               "HKEY_CURRENT_USER", subkeyName))
            errorText.AppendLine(exception.Message)
            Throw New RegistryHelperException(errorText.ToString())
        End Try
        Return subkey
    End Function

    ''' <summary>
    ''' Get a subkey from HKEY_CURRENT_USER. If this key can not be opened, attempt
    ''' to open the same subkey from HKEY_LOCAL_MACHINE.
    ''' This function will throw <see cref="RegistryHelperException"/> 
    ''' if neither registry root hives can be opened, or if the subkey is not found.
    ''' The caller of this function must close the key.
    ''' </summary>
    Public Shared Function GetRegistryKey(ByVal subkeyName As String, _
                                          Optional ByVal writeAccess As Boolean = False) As RegistryKey
        ' Any failure under HKEY_CURRENT_USER, including a missing key, falls back to
        ' HKEY_LOCAL_MACHINE.
        Try
            Return GetRegistryKey(subkeyName, Registry.CurrentUser, writeAccess)
        Catch ex As RegistryHelperException
            ' The fallback key is always opened read-only, whatever writeAccess was.
            Return GetRegistryKey(subkeyName, Registry.LocalMachine, False)
        End Try
    End Function

    ''' <summary>
    ''' Write a value to the specified subkey.
    ''' </summary>
    Public Shared Sub WriteRegistryValue(ByVal subKey As RegistryKey, _
                                           ByVal valueName As String, _
                                           ByVal value As String)
        Try
            ' Every failure is rethrown as RegistryHelperException.
            subKey.SetValue(valueName, value)
        Catch exception As Exception
            Dim errorText As New StringBuilder
            errorText.AppendLine(String.Format("Exception while writing registry value: {0}\{1}\{2}", _
                                               "HKEY_CURRENT_USER", _
                                               subKey, _
                                               valueName))
            errorText.AppendLine(exception.Message)
            Throw New RegistryHelperException(errorText.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Read a value from the specified subkey.
    ''' This function will throw <see cref="RegistryHelperException"/> 
    ''' if the value is not found or is empty.
    ''' </summary>
    Public Shared Function ReadRegistryValue(ByVal subKey As RegistryKey, _
                                     ByVal valueName As String, _
                                     Optional ByVal throwOnEmptyValue As Boolean = True) As String

        Dim returnValue As String = String.Empty
        Try


            ' A missing value yields Nothing. A value of a non-string registry type makes the cast
            ' throw, and that error is wrapped below.
            returnValue = CType(subKey.GetValue(valueName), String)

            ' With throwOnEmptyValue False, a missing value is returned as Nothing rather than
            ' String.Empty.
            If String.IsNullOrEmpty(returnValue) And throwOnEmptyValue Then
                Dim errorMessage As New StringBuilder
                errorMessage.AppendLine(String.Format("Registry value not found: {0}\{1}\{2}", _
                                                      "HKEY_CURRENT_USER", _
                                                      subKey, _
                                                       valueName))
                Throw New RegistryHelperException(errorMessage.ToString())
            End If

        Catch exception As Exception

            Dim errorMessage As New StringBuilder
            errorMessage.AppendLine(String.Format("Exception while reading registry value: {0}\{1}\{2}", _
                                                  "HKEY_CURRENT_USER", _
                                                  subKey, _
                                                  valueName))
            errorMessage.AppendLine(exception.Message)
            Throw New RegistryHelperException(errorMessage.ToString())

        End Try

        Return returnValue

    End Function

End Class
