Imports FcFsMigration
Imports System.Runtime.InteropServices

Namespace Global.WindowsInstaller
''' <summary>
''' Calls go through IDispatch by DispId, not by vtable position, so each DispId must match the
''' Windows Installer automation member it names.
''' </summary>
<ComImport, Guid("000C1093-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface Record

    '''<summary>フィールドの数を返す</summary>
    <DispId(0)>
    ReadOnly Property FieldCount() As Integer

    ''' <summary>DoubleData,IntegerData 等を使用せず、StringData のみを使用することにします。</summary>
    ''' <param name="Field">UINT ほにゃらを入れても StringData で扱ってくれい</param>
    <DispId(1)>
    Default Property StringData(<[In]> ByVal Field As Integer) As String

End Interface


''' <summary>
''' http://msdn.microsoft.com/en-us/library/windows/desktop/aa371136.aspx
''' </summary>
<ComImport, Guid("000C109C-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface View

    ''' <summary>We need only the simplest signature.</summary>
    ''' <param name="Params">Input. Contains field values to be assigned for columns represented by question marks in the Sql string. If no parameter marker is present in Sql, the Params argument may be EMPTY or omitted.</param>
    ''' <remarks>Calling View.Execute as a method manipulates the view object. This includes assigning parameters, executing the query, fetching data, and closing the view, etc. The method runs for all rows and closes (disposes) the view. By using a prepared statement, it can execute repeatedly with fresh data by assigning parameters in subsequent calls.</remarks>
    <PreserveSig, DispId(1)>
    Sub [Execute](<[In], MarshalAs(UnmanagedType.Interface)> Optional ByVal Params As Record = Nothing)

    ''' <summary>Fetches the next row from the view if the view was created with a SQL SELECT statement. If the view was created with any other type of SQL statement, the Fetch method returns a null Record without error.</summary>
    ''' <returns>the next row in the form of a record in the View and returns Nothing at the end of the result query; returns error if the view has been closed or if there is a processing error.</returns>
    <PreserveSig, DispId(2)>
    Function Fetch() As <MarshalAs(UnmanagedType.Interface)> Record

End Interface


''' <summary>
''' http://msdn.microsoft.com/en-us/library/windows/desktop/aa369436.aspx
''' </summary>
<ComImport, Guid("000C109D-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface Database

    ''' <summary>Creates a view object and executes a SQL query.</summary>
    ''' <param name="Sql">Required. SQL query string from SELECT, INSERT, UPDATE, or DELETE command.All the tables in the query must be persistent.</param>
    ''' <returns>Returns the new View object, or Nothing if the SQL query string contains a syntax error.</returns>
    <PreserveSig, DispId(3)>
    Function OpenView(<[In], MarshalAs(UnmanagedType.BStr)> ByVal Sql As String) As <MarshalAs(UnmanagedType.Interface)> View

End Interface


''' <summary>
''' http://msdn.microsoft.com/en-us/library/windows/desktop/aa369431.aspx
''' </summary>
<ComImport, Guid("000C1090-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface Installer

    ''' <summary>Opens an existing database.</summary>
    ''' <param name="DatabasePath">Required. Full path to file.</param>
    ''' <param name="OpenMode">Required. Integer or string value that indicates the open mode to use when opening the specified file.</param>
    ''' <returns>Returns the database object for the opened database.</returns>
    <PreserveSig, DispId(4)>
    Function OpenDatabase(<[In], MarshalAs(UnmanagedType.BStr)> DatabasePath As String, <[In], MarshalAs(UnmanagedType.Struct)> OpenMode As Object) As <MarshalAs(UnmanagedType.Interface)> Database

End Interface

End Namespace
