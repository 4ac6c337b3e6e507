' Stand-in: ersetzt die Fenster-, Skin- und Darstellungsteile der WinForms-Steuerelementsammlung
' (XtraForm, XtraMessageBox, UserLookAndFeel, SkinSvgPalette, Appearance), die frmAssistent
' benutzt. Skins werden angenommen, aber nicht gezeichnet.

Imports System.Drawing
Imports System.Windows.Forms

Namespace DevExpress.XtraEditors

  Public Class XtraForm
    Inherits Form
  End Class

  Public NotInheritable Class XtraMessageBox
    Private Sub New()
    End Sub

    Public Shared Property SmartTextWrap As Boolean
  End Class

End Namespace

Namespace DevExpress.LookAndFeel

  Public Class UserLookAndFeel
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property [Default] As New UserLookAndFeel

    ''' <summary>
    ''' Nimmt den Skin an; gezeichnet wird weiter mit einfachem Windows Forms.
    ''' </summary>
    Public Sub SetSkinStyle(Palette As SkinSvgPalette)
    End Sub
  End Class

  Public Class SkinSvgPalette
    Private Sub New()
    End Sub

    Public NotInheritable Class WXICompact
      Private Sub New()
      End Sub

      Public Shared ReadOnly Property OfficeWhite As New SkinSvgPalette
    End Class
  End Class

End Namespace

Namespace DevExpress.Utils

  Public Enum WordWrap
    Wrap
  End Enum

  Public Enum VertAlignment
    Top
  End Enum

  ''' <summary>
  ''' Darstellungsangaben eines Steuerelements. Nur die Hintergrundfarbe der Optionsgruppe wird
  ''' angewandt; die Textoptionen werden angenommen (LabelControl bricht ohne AutoSize ohnehin
  ''' um und richtet oben aus).
  ''' </summary>
  Public Class AppearanceObject
    Public Property BackColor As Color
    Public ReadOnly Property Options As New AppearanceOptions
    Public ReadOnly Property TextOptions As New TextOptions
  End Class

  Public Class AppearanceOptions
    Public Property UseBackColor As Boolean
    Public Property UseTextOptions As Boolean
  End Class

  Public Class TextOptions
    Public Property WordWrap As WordWrap
    Public Property VAlignment As VertAlignment
  End Class

End Namespace
