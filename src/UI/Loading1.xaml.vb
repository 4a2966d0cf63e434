Imports System.Windows
Imports System.Windows.Controls

Namespace UI

	Partial Public Class Loading1
		Inherits UserControl

		''' <summary>
		''' InitializeComponent must run first; the named rectangles stay null until it does.
		''' </summary>
		Public Sub New()
			' Cette chaîne d'appel est requise par le Concepteur.
			InitializeComponent()

			' Ajoutez toute initialisation après l'appel de la méthode InitializeComponent().

		End Sub

	End Class

End Namespace
