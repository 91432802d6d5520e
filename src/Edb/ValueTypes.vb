Option Explicit On
Option Strict On

Namespace Edb
''' <summary>EDB reference: (type index, entity ID), with an optional sub ID.
''' The NULL reference is (0xFFFF, int.MaxValue) or (0, 0).</summary>
Public Structure EdbRef
  Public ReadOnly TypeId As Integer
  Public ReadOnly Id As Integer
  ''' <summary>Sub ID of the reference. 0: none.</summary>
  Public ReadOnly SubId As Integer

  Public Sub New(typeId As Integer, id As Integer)
    Me.TypeId = typeId : Me.Id = id
  End Sub
  Public Sub New(typeId As Integer, id As Integer, subId As Integer)
    Me.TypeId = typeId : Me.Id = id : Me.SubId = subId
  End Sub

  Public ReadOnly Property IsNull As Boolean
    Get
      ' Either marker alone is enough: (5, Integer.MaxValue) is null too.
      Return TypeId = &HFFFF OrElse Id = Integer.MaxValue OrElse (TypeId = 0 AndAlso Id = 0)
    End Get
  End Property

  ''' <summary>Unique key: type and ID.</summary>
  Public ReadOnly Property Key As Long
    Get
      ' The Id is masked so a negative Id does not overwrite the type bits: (1, -1) gives
      ' &H1FFFFFFFF. SubId is not part of the key.
      Return CLng(TypeId) << 32 Or (CLng(Id) And &HFFFFFFFFL)
    End Get
  End Property

  ''' <summary>Two references are equal when type and ID agree (the key).</summary>
  Public Shared Operator =(a As EdbRef, b As EdbRef) As Boolean
    Return a.Key = b.Key
  End Operator
  Public Shared Operator <>(a As EdbRef, b As EdbRef) As Boolean
    Return a.Key <> b.Key
  End Operator

  Public Overrides Function ToString() As String
    If IsNull Then Return "(null)"
    ' The sub ID is shown only when it is non-zero.
    Return If(SubId <> 0, $"[{TypeId}:{Id}/{SubId}]", $"[{TypeId}:{Id}]")
  End Function

End Structure

''' <summary>A point with Double coordinates.</summary>
Public Structure PointD
  Public X As Double
  Public Y As Double
  Public Sub New(x As Double, y As Double)
    Me.X = x : Me.Y = y
  End Sub
  Public Overrides Function ToString() As String
    ' Invariant culture with up to three decimals: (1.5, 2) gives "(1.5; 2)".
    Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.###}; {1:0.###})", X, Y)
  End Function
End Structure

End Namespace
