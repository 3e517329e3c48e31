' Enumerates product kinds, valued 1 through 5 in declaration order, leaving 0 undefined.
Imports System.Runtime.CompilerServices

<System.CLSCompliant(True)>
Public Enum EProductType
	ConferenceSet = 1
	AudioTrack
	Manual
	Video
	Sermon
End Enum
