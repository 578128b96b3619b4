' Records, for one login, three permission flags plus accompanying SQL text, and reports whether
' all three flags are set.
Namespace Beheer

	Public Class TestomgevingRechten

		Public Sub New()
			Login = ""
			NodigeSql = ""
		End Sub

		Public Property Login As String

		Public Property KanAanmaken As Boolean

		Public Property KanBackupData As Boolean

		Public Property KanBackupSysteem As Boolean

		Public Property NodigeSql As String

		Public ReadOnly Property InOrde As Boolean
			Get
				' False when any one flag is unset; a new instance starts with all three False.
				Return KanAanmaken AndAlso KanBackupData AndAlso KanBackupSysteem
			End Get
		End Property

	End Class

End Namespace
