' Stand-in for the framework's System.Management queries (WMI), which Mono does not implement.
' A WQL query "SELECT * FROM FileStreamSettings [WHERE InstanceName='<name>']" lists the SQL
' Server instances of the stand-ins' settings file (sections MSSQL$<INSTANCE>, or MSSQLSERVER
' for the default instance), and the asked-for instance when a running SQL Server stand-in serves
' it, with the FILESTREAM setting recorded there.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports StandIns

Namespace System.Management
    Public Class ObjectQuery
        Public Sub New(query As String)
            QueryString = query
        End Sub

        Public Property QueryString As String
    End Class

    Public Class WqlObjectQuery
        Inherits ObjectQuery

        Public Sub New(query As String)
            MyBase.New(query)
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Inherits Component

        Private Shared ReadOnly Wql As New Regex(
            "^\s*SELECT\s+\*\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'((?:[^'\\]|\\.)*)')?\s*$",
            RegexOptions.IgnoreCase)
        Private ReadOnly _query As ObjectQuery

        ''' <summary>
        ''' The scope is ignored in this stub, whereas System.Management uses it to choose the
        ''' machine and namespace.
        ''' </summary>
        Public Sub New(scope As ManagementScope, query As ObjectQuery)
            _query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim match = Wql.Match(_query.QueryString)
            ' Any other class or query shape throws here, whereas System.Management runs any WQL
            ' query.
            If Not match.Success OrElse Not String.Equals(match.Groups(1).Value, "FileStreamSettings", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("The WMI stand-in serves only SELECT * FROM FileStreamSettings, not " & _query.QueryString & ".")
            End If
            Dim sections = StandInSettings.ReadSections()
            ' Only one equality condition in the WHERE clause is understood.
            Dim wanted = If(match.Groups(2).Success, Regex.Replace(match.Groups(3).Value, "\\(.)", "$1"), Nothing)
            If wanted IsNot Nothing AndAlso String.Equals(match.Groups(2).Value, "InstanceName", StringComparison.OrdinalIgnoreCase) AndAlso
                Not sections.ContainsKey("MSSQL$" & wanted) AndAlso StandInSettings.BrowserPort(wanted) > 0 Then
                sections.Add("MSSQL$" & wanted, New Dictionary(Of String, String)())
            End If
            Dim found = New List(Of ManagementObject)()
            For Each section In sections
                Dim instanceName As String
                If section.Key.StartsWith("MSSQL$", StringComparison.OrdinalIgnoreCase) Then
                    instanceName = section.Key.Substring(6)
                ElseIf String.Equals(section.Key, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase) Then
                    instanceName = section.Key
                Else
                    Continue For
                End If
                Dim item = ManagementObject.FileStreamSettings(section.Key, instanceName, section.Value)
                If wanted IsNot Nothing AndAlso Not String.Equals(Convert.ToString(item.GetPropertyValue(match.Groups(2).Value)), wanted, StringComparison.OrdinalIgnoreCase) Then Continue For
                found.Add(item)
            Next
            Return New ManagementObjectCollection(found)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly _items As List(Of ManagementObject)

        Friend Sub New(items As List(Of ManagementObject))
            _items = items
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(_items)
        End Function

        Private Function GetEnumeratorOfItems() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Does nothing here, whereas System.Management releases the underlying WMI objects.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Class ManagementObjectEnumerator
            Implements IEnumerator, IDisposable

            Private ReadOnly _items As List(Of ManagementObject)
            Private _index As Integer = -1

            Friend Sub New(items As List(Of ManagementObject))
                _items = items
            End Sub

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    Return _items(_index)
                End Get
            End Property

            Private ReadOnly Property CurrentItem As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                _index += 1
                Return _index < _items.Count
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                _index = -1
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class
End Namespace
