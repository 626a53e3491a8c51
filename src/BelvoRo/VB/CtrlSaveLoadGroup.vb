' Holds a DataClass given at construction and hands each added control name to its CreateThread
' method; three option classes carry Boolean flags for list views, data grids and combo boxes,
' each starting as False.
Imports System.Data.SQLite

Namespace BelvoRo.VB
    Public Class CtrlSaveLoadGroupClass
        Private mData As DataClass


        Public Sub New(vData As DataClass)


            mData = vData
        End Sub

        Public Sub AddControlName(vName As String)

            ' The name is passed on unchanged, with no check here for empty or repeated names.
            mData.CreateThread(vName)

        End Sub


    End Class


    Public Class ListViewOptionClass
        Property HeaderOnly As Boolean

        Public Sub New()

            HeaderOnly = False
        End Sub

    End Class


    Public Class DataGridViewOptionClass

        Property HeaderOnly As Boolean
        Property ListOnly As Boolean


        Public Sub New()
            HeaderOnly = False
            ListOnly = False
        End Sub

    End Class

    Public Class ComboBoxOptionClass
        Property SaveListItems As Boolean


        Public Sub New()
            SaveListItems = False
        End Sub

    End Class

End Namespace
