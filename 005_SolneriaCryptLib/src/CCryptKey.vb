Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports Solneria.ExtensionLib.ExtensionLib

Public Class CCryptKey
   Implements IDisposable

   'Security hazard. Populates heap with secret key
   Private _gch As GCHandle
   Private _key As String

   ''' <summary>
   ''' Concatenates the id and suffix, and the constructor keeps the first 8 characters, so "AB12"
   ''' and "XYZ9QQ" give "AB12XYZ9". A total under 8 characters makes Substring throw.
   ''' </summary>
   Public Shared Function GetNewCCryptKeyClient(pv_ClientId As String, pv_KeySuffix As String) As CCryptKey
      Dim wv_Result As CCryptKey = Nothing
      Try
         wv_Result = New CCryptKey(pv_ClientId & pv_KeySuffix)
      Catch ex As Exception
         Throw New Exception(ex.xGetExceptionInfo())
      End Try
      Return wv_Result
   End Function

   ''' <summary>
   ''' Returns the 8-character key, which stays readable after Dispose.
   ''' </summary>
   Public ReadOnly Property GetKey As String
      Get
         Return _key
      End Get
   End Property

   Public Sub New(pv_Key As String)
      Try
         'Always 8 bytes in length for Single des
         _key = pv_Key.Substring(0, 8)
         'Pin key to the heap
         _gch = GCHandle.Alloc(_key, GCHandleType.Pinned)
      Catch ex As Exception
         Throw New Exception(ex.xGetExceptionInfo())
      End Try
   End Sub

   ''' <summary>
   ''' Frees only the pinned handle, and _key stays referenced. A second call throws because the
   ''' handle is already freed.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      Try
         'Release pinned key
         _gch.Free()
      Catch ex As Exception
         Throw New Exception(ex.xGetExceptionInfo())
      End Try

   End Sub
End Class
