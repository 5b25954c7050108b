' Stand-in for the framework's System.Management objects (WMI), which Mono does not implement.
' A FileStreamSettings object is one SQL Server instance of the stand-ins' settings file;
' EnableFileStream records AccessLevel and ShareName in that instance's section
' (filestream_access_level, filestream_share_name), where the SQL Server stand-in and the
' project read them back, and returns ReturnValue 0.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports StandIns

Namespace System.Management
    Public Class ManagementBaseObject
        Inherits Component

        Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(propertyName As String) As Object
            Get
                Return GetPropertyValue(propertyName)
            End Get
            Set(value As Object)
                ' Setting an unknown name adds it here, unlike System.Management, which throws a
                ' ManagementException.
                Properties(propertyName) = value
            End Set
        End Property

        Public Function GetPropertyValue(propertyName As String) As Object
            Dim value As Object = Nothing
            If Not Properties.TryGetValue(propertyName, value) Then
                ' This stub throws ArgumentException, whereas System.Management throws a
                ' ManagementException with the code NotFound.
                Throw New ArgumentException("Not found: property " & propertyName & ".", NameOf(propertyName))
            End If
            Return value
        End Function
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Private _section As String

        Friend Shared Function FileStreamSettings(section As String, instanceName As String, settings As Dictionary(Of String, String)) As ManagementObject
            Dim item = New ManagementObject() With {._section = section}
            Dim level As String = Nothing
            Dim share As String = Nothing
            settings.TryGetValue("filestream_access_level", level)
            settings.TryGetValue("filestream_share_name", share)
            item.Properties("InstanceName") = instanceName
            item.Properties("AccessLevel") = If(String.IsNullOrEmpty(level), 0UI, UInteger.Parse(level))
            item.Properties("ShareName") = If(share, "")
            Return item
        End Function

        Public Function GetMethodParameters(methodName As String) As ManagementBaseObject
            CheckMethod(methodName)
            Dim parameters = New ManagementBaseObject()
            parameters.Properties("AccessLevel") = Nothing
            parameters.Properties("ShareName") = Nothing
            Return parameters
        End Function

        ''' <summary>
        ''' The options argument is ignored here, while System.Management applies it, for example
        ''' its timeout.
        ''' </summary>
        Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As InvokeMethodOptions) As ManagementBaseObject
            CheckMethod(methodName)
            Dim level = Convert.ToUInt32(inParameters("AccessLevel"))
            Dim share = Convert.ToString(inParameters("ShareName"))
            StandInSettings.SetValue(_section, "filestream_access_level", level.ToString())
            StandInSettings.SetValue(_section, "filestream_share_name", share)
            Properties("AccessLevel") = level
            Properties("ShareName") = share
            Dim result = New ManagementBaseObject()
            result.Properties("ReturnValue") = 0UI
            Return result
        End Function

        Private Shared Sub CheckMethod(methodName As String)
            If Not String.Equals(methodName, "EnableFileStream", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("The WMI stand-in serves only FileStreamSettings.EnableFileStream, not " & methodName & ".")
            End If
        End Sub
    End Class
End Namespace
