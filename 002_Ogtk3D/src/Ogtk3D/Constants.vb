' Byte layout constants for one packed 32-byte vertex record holding normal, position, default
' colour and colour index, each offset chained from the previous field's size.
Namespace Ogtk3D
	Public Module Constants

		Public Const VertexByteLength As Int32 = 4 * 8
		Public Const NormalOffset As Int32 = 0
		Public Const PositionOffset As Int32 = NormalOffset + 3 * 4
		Public Const ColorDefaultOffset As Int32 = PositionOffset + 3 * 4
		''' <summary>
		''' Offset 28; these last 4 bytes end exactly at VertexByteLength, 32.
		''' </summary>
		Public Const ColorIndexOffset As Int32 = ColorDefaultOffset + 4

		Public Const PositionByteLength As Int32 = 3 * 4
		Public Const NormalByteLength As Int32 = 3 * 4
		Public Const ColorByteLength As Int32 = 4

		Public Const RgbOffset As Int32 = 0
		Public Const RgbStep As Int32 = 1

	End Module
End Namespace
