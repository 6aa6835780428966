Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Views.Help
    ''' <summary>
    ''' Beschreibt einen einzelnen Inhaltsbaustein eines Hilfeartikels.
    ''' </summary>
    Public Class HelpBlock

        ''' <summary>
        ''' Art des Bausteins, z. B. heading, paragraph, list, note oder image.
        ''' </summary>
        ''' <returns>Bausteintyp.</returns>
        Public Property Type As String

        ''' <summary>
        ''' Optionale Überschrift des Bausteins.
        ''' </summary>
        ''' <returns>Überschrift des Bausteins.</returns>
        Public Property Title As String

        ''' <summary>
        ''' Textinhalt für Absätze, Hinweise oder Bildbeschriftungen.
        ''' </summary>
        ''' <returns>Textinhalt des Bausteins.</returns>
        Public Property Text As String

        ''' <summary>
        ''' Einträge für Listenbausteine.
        ''' </summary>
        ''' <returns>Liste der Listeneinträge.</returns>
        Public Property Items As List(Of String) = New List(Of String)

        ''' <summary>
        ''' Relativer Bildpfad für Bildbausteine.
        ''' </summary>
        ''' <returns>Relativer Bildpfad.</returns>
        Public Property Source As String

        ''' <summary>
        ''' Optionale Bildunterschrift oder Legende.
        ''' </summary>
        ''' <returns>Bildunterschrift oder Legende.</returns>
        Public Property Caption As String

    End Class
End Namespace
