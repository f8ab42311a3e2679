''' <summary>
''' Bundles eleven per-thickness values, ten numbers and the string BoutAfmeting, fixed at
''' construction and exposed one-to-one through getters. There are no setters, so a table changes
''' only by replacing the whole instance, as Globals.SetThicknessTable does. The constructor is
''' purely positional and does no checking, so argument order decides meaning: in the row for
''' thickness 1, 32.5 lands in MaximumHoH, 27.5 in MinimumHoH and "M16" in BoutAfmeting.
''' Globals.CalcHolePattern reads MaximumHoH and MinimumHoH to size hole spacing, and
''' Globals.CreateHolePattern reads GatDia as the drill diameter.
''' </summary>
Public Class ThicknessTable

    Private Flensbreedte As Double
    Private GatAfstandFlens As Double
    Private GatDia As Double
    Private SlijtPlaatGatDia As Double
    Private MaximumHoH As Double
    Private MinimumHoH As Double
    Private Afronding As Double
    Private BoutAfmeting As String
    Private LetterGrootte As Double
    Private NummersAfstand As Double
    Private BoutLengte As Double

    Public Sub New(Flensbreedte As Double, GatAfstandFlens As Double,
                   GatDia As Double, SlijtPlaatGatDia As Double,
                   MaximumHoH As Double, MinimumHoH As Double,
                   Afronding As Double, BoutAfmeting As String,
                   LetterGrootte As Double, NummersAfstand As Double,
                   BoutLengte As Double)

        Me.Flensbreedte = Flensbreedte
        Me.GatAfstandFlens = GatAfstandFlens
        Me.GatDia = GatDia
        Me.SlijtPlaatGatDia = SlijtPlaatGatDia
        Me.MaximumHoH = MaximumHoH
        Me.MinimumHoH = MinimumHoH
        Me.Afronding = Afronding
        Me.BoutAfmeting = BoutAfmeting
        Me.LetterGrootte = LetterGrootte
        Me.NummersAfstand = NummersAfstand
        Me.BoutLengte = BoutLengte

    End Sub

    Public Function GetFlensbreedte() As Double
        Return Flensbreedte
    End Function

    Public Function GetGatAfstandFlens() As Double
        Return GatAfstandFlens
    End Function

    Public Function GetGatDia() As Double
        Return GatDia
    End Function

    Public Function GetSlijtPlaatGatDia() As Double
        Return SlijtPlaatGatDia
    End Function

    Public Function GetMaximumHoH() As Double
        Return MaximumHoH
    End Function

    Public Function GetMinimumHoH() As Double
        Return MinimumHoH
    End Function

    Public Function GetAfronding() As Double
        Return Afronding
    End Function

    Public Function GetBoutAfmeting() As String
        Return BoutAfmeting
    End Function

    Public Function GetLetterGrootte() As Double
        Return LetterGrootte
    End Function

    Public Function GetNummersAfstand() As Double
        Return NummersAfstand
    End Function

    Public Function GetBoutLengte() As Double
        Return BoutLengte
    End Function

End Class
