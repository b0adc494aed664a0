' Declares a COM interface for a result-set object as a local embedded type. Callers reach the
' object through fixed dispatch IDs: Execute takes up to sixteen optional variant arguments, Next
' and Close return Boolean status, and values are read by column index or column name.
Imports WebFunction
Imports System.Runtime.InteropServices

Namespace Global.CacheActiveX
''' <summary>
''' ComImport with TypeIdentifier makes this interface equivalent to the COM interface with this
''' GUID, so the GUID must match the server's type library exactly.
''' </summary>
<ComImport> _
<TypeIdentifier> _
<Guid("F94FF6C8-E6A1-44E1-AC3E-2A42E43708DA")> _
Public Interface IResultSet
	''' <summary>
	''' Calls go by these DispId values, not by declaration order, so each must match the server's
	''' dispatch identifier.
	''' </summary>
	<DispId(2)> _
	Function Execute(<[In], [Optional], MarshalAs(UnmanagedType.Struct)> par1 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par2 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par3 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par4 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par5 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par6 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par7 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par8 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par9 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par10 As Object, _
		<[In], [Optional], MarshalAs(UnmanagedType.Struct)> par11 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par12 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par13 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par14 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par15 As Object, <[In], [Optional], MarshalAs(UnmanagedType.Struct)> par16 As Object) As Boolean
	<DispId(3)> _
	Function [Next]() As Boolean
	<DispId(6)> _
	Function Close() As Boolean
	<DispId(5)> _
	Function GetData(<[In]> idx As Int16) As <MarshalAs(UnmanagedType.Struct)> Object
    <DispId(11)> _
    Function GetDataByName(<[In], MarshalAs(UnmanagedType.BStr)> col_name As String) As <MarshalAs(UnmanagedType.Struct)> Object
End Interface
End Namespace
