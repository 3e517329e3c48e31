' Enumerates kinds of setting value, numbered from 1 upward.
Imports System.Runtime.CompilerServices

<System.CLSCompliant(True)>
Public Enum ESettingType
	Text = 1
	Html
	[Image]
	''' <summary>
	''' Brackets let keyword names such as Boolean and Integer serve as members.
	''' </summary>
	[Boolean]
        [Integer]
        ProductId
End Enum
