' Holds match tests for list items and filters: one class compares items by Cnpj (optionally
' excluding one item id), the other matches filters by item id and column type, and callers must
' set the public fields before calling any method; under Option Compare Text the Cnpj equality
' ignores letter case.
Option Compare Text

Imports Cyreren.Analises.Model
Imports Cyreren.Core.Model

Partial Friend Class frmComparacaoFiltro
    Inherits Form

    Partial Friend NotInheritable Class CnpjItemComparador
        Public IdItem As Integer
        Public Item As ItemLista

        Friend Function MesmoCnpj(ByVal f As ItemLista) As Boolean
            Return f.Cnpj = Me.Item.Cnpj
        End Function

        Friend Function MesmoCnpjItem(ByVal f As ItemLista) As Boolean
            Return f.Cnpj = Me.Item.Cnpj
        End Function

        Friend Function CnpjEmOutroItem(ByVal c As ItemLista) As Boolean
            ' True only for another item with the same Cnpj, so an item never matches itself when
            ' IdItem holds its own Id.
            Return c.Cnpj = Me.Item.Cnpj And c.Id <> Me.IdItem
        End Function

        Friend Function CnpjEmOutroItemLista(ByVal c As ItemLista) As Boolean
            Return c.Cnpj = Me.Item.Cnpj And c.Id <> Me.IdItem
        End Function
    End Class

    Friend NotInheritable Class FiltroItemComparador
        Public Item As ItemLista
        Public TipoColuna As eTipoColuna

        Friend Function CorrespondeFiltro(ByVal f As Filtro) As Boolean
            ' Both item id and column type must match, so a filter on that item for another column
            ' gives False.
            Return f.Id.Value = Me.Item.Id And f.Tipo = Me.TipoColuna
        End Function
    End Class
End Class
