' Declares an embedded COM interface for a list of variant items with add, indexed access and a
' count. It also exposes the standard COM enumerator so .NET code can iterate it with For Each.
Imports WebFunction
Imports System.Runtime.InteropServices

Namespace Global.CacheActiveX
<ComImport> _
<Guid("BD1ED984-1BA1-4B41-8E91-324A1AE0C322")> _
<TypeIdentifier> _
Public Interface ISyslist
    Inherits IEnumerable
	''' <summary>
	''' DispId -4 is the standard COM new-enum ID, and the custom marshaler wraps the returned
	''' IEnumVARIANT as a .NET IEnumerator. Shadows is needed because IEnumerable already declares
	''' GetEnumerator.
	''' </summary>
	<DispId(-4)> _
	Shadows Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> IEnumerator
	<DispId(7)> _
	Sub Add(<[In], MarshalAs(UnmanagedType.Struct)> val As Object)
	<DispId(9)> _
	Default Property Item(<[In]> idx As Integer) As <MarshalAs(UnmanagedType.Struct)> Object
	<DispId(8)> _
	Property ItemList(<[In]> idx As Integer) As <MarshalAs(UnmanagedType.IDispatch)> Object
	<DispId(2)> _
	ReadOnly Property Count As Integer
End Interface
End Namespace
