''' <summary>
''' Enumerates submission kinds, numbered 1 through 9 in declaration order, so 0 matches none.
''' </summary>
Public Enum ESubmissionType
	Transcription = 1
	Corrections
	Missing_Notes
	Missing_MP3
	Manual_Translations
	Feedback_Mike
	Feedback_Website
	Sermon_Photos
        Testimony
End Enum
