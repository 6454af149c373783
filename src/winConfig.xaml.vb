' Dialog for choosing which of twenty data fields are enabled in clsConfig.DataFields. On load it
' creates one CheckBox per eDataFields value, putting indices 0–9 in spLeft and 10–19 in spRight,
' each set from the stored flag. OK copies the boxes back by their position in each panel. The
' enum order, the panel order and the DataFields indices must therefore stay in step. The context
' menu checks or clears every box, and Cancel closes with False without writing anything.
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class winConfig

    ''' <summary>
    ''' Each member's ordinal is its DataFields index and its name is its label; the loops assume
    ''' exactly twenty members split ten per column.
    ''' </summary>
    Public Enum eDataFields
        Actors
        Awards
        BoxOffice
        Country
        Director
        DVD
        Genre
        imdbID
        imdbRating
        imdbVotes
        Language
        Metascore
        Plot
        Production
        Rated
        Released
        Runtime
        Type
        Writer
        Year
    End Enum

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click

        Me.DialogResult = False

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        Try

            ' Item(x) assumes each panel holds only the ten generated boxes in creation order; any
            ' other child shifts indices or fails the cast.
            For x As Integer = 0 To 9

                With CType(spLeft.Children.Item(x), CheckBox)

                    ' The boxes are only ever set from Booleans, so IsChecked has a value here.
                    clsConfig.DataFields(x) = .IsChecked.Value

                End With

            Next

            For x As Integer = 0 To 9

                With CType(spRight.Children.Item(x), CheckBox)

                    clsConfig.DataFields(x + 10) = .IsChecked.Value

                End With

            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

        ' Also reached after a caught error, so the dialog closes with True and any flags copied
        ' before the failure stay written.
        Me.DialogResult = True

    End Sub

    Private Sub CheckUncheckAll(ByVal Check As Boolean)

        Try

            For x As Integer = 0 To 9

                With CType(spLeft.Children.Item(x), CheckBox)

                    .IsChecked = Check

                End With

            Next

            For x As Integer = 0 To 9

                With CType(spRight.Children.Item(x), CheckBox)

                    .IsChecked = Check

                End With

            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

    Private Sub cmnuCheckAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuCheckAll.Click

        Me.CheckUncheckAll(True)

    End Sub

    Private Sub cmnuUncheckAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuUncheckAll.Click

        Me.CheckUncheckAll(False)

    End Sub

    Private Sub winConfig_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try

            For x As Integer = 0 To 9

                Dim Field As String = System.Enum.GetName(GetType(eDataFields), x)
                Dim cb As CheckBox = New CheckBox
                ' No current member contains "__", so labels equal the enum names.
                cb.Content = Field.Replace("__", " ")
                ' Tag records the DataFields index, but btnOK_Click reads back by position, not by
                ' Tag.
                cb.Tag = x
                cb.IsChecked = clsConfig.DataFields(x)
                Me.spLeft.Children.Add(cb)

            Next

            ' For example, x = 11 gives "Metascore" and reads DataFields(11), which btnOK_Click
            ' later writes from spRight item 1.
            For x As Integer = 10 To 19

                Dim Field As String = System.Enum.GetName(GetType(eDataFields), x)
                Dim cb As CheckBox = New CheckBox
                cb.Content = Field.Replace("__", " ")
                cb.Tag = x
                cb.IsChecked = clsConfig.DataFields(x)
                Me.spRight.Children.Add(cb)

            Next

        Catch ex As Exception

            clsError.ShowError(ex)

        End Try

    End Sub

End Class
