' Edits a set of linked queries and their predicates in a dialog, working on a clone so the
' caller's object only changes on a successful save. The constructor clones the passed
' LinkedQueries and wraps the clone's predicates in a MultiPredicate that the view edits
' separately. Leaving the Design view copies those predicates back and rebuilds both the source
' and transpiled SQL text. GuardarCambios checks keys and name uniqueness, then copies the clone
' back into the original instance. Business items from the catalog are dropped onto the selected
' query node, and a query is created first if none exists.
Imports Sydadex.Common
Imports Sydadex.Sql
Imports Sydadex.Wpf
Imports Sydadex.Wpf.Controles
Imports Sydadex.Wpf.Controls
Imports Sydadex.Wpf.Paneles
Imports Sydadex.Wpf.Reports

Namespace View
Partial Public Class PanelLinkedQueriesProperties
    Inherits PanelBase
    Implements IBusinessItemReceiver, IControlWithCatalogView

    Private _SelectedView As PanelLinkedQueriesPropertiesViews = PanelLinkedQueriesPropertiesViews.Design
    Public Property SelectedView As PanelLinkedQueriesPropertiesViews
        Get
            Return _SelectedView
        End Get
        Set(value As PanelLinkedQueriesPropertiesViews)
            ' The SQL text is rebuilt only when leaving Design for a view whose enum value
            ' converts to True (nonzero), so the text views show the current design.
            If _SelectedView = PanelLinkedQueriesPropertiesViews.Design And CBool(value) Then
                ' Predicates are edited in their own MultiPredicate, so they must be copied into
                ' the clone before its SQL is generated.
                LinkedQueries.Predicates = Predicates.Predicates
                ' Each query gets a header line followed by its code, and queries are separated by
                ' three line breaks; with queries A and B this gives "--------- A ---------", A's
                ' code, two blank lines, then "--------- B ---------" and B's code.
                Dim joinQueries = Function(codeSelector As Func(Of ILinkedQuery, String)) String.Join(vbCrLf & vbCrLf & vbCrLf, LinkedQueries.AllDescendants.Select(Function(lq) $"--------- {lq.Name} ---------{vbCrLf}{codeSelector(lq)}"))
                SydadexSql = joinQueries(Function(lq As ILinkedQuery) lq.Cast(Of LinkedQuery).SydadexSql)
                ' Sql holds the transpiled form of each query, while SydadexSql holds the source
                ' form.
                Sql = joinQueries(Function(lq As ILinkedQuery) Catalog.TranspileSingle(lq.Cast(Of LinkedQuery).SydadexSql))
            End If
            _SelectedView = value
        End Set
    End Property
    Public Property Sql As String
    Public Property SydadexSql As String
    Public ReadOnly Property Catalog As ICommonCatalog
    Public ReadOnly Property Predicates As MultiPredicate
    Public ReadOnly Property LinkedQueries As LinkedQueries
    Private ReadOnly Original As LinkedQueries
    Private Sub New(linkedQueries As LinkedQueries, cat As ICommonCatalog)
        MyBase.New(Sydadex.Common.Language.Literals.Queries)
        Me.InitializeComponent()
        _Catalog = cat
        Original = linkedQueries
        ' Edits go to this clone, so cancelling the dialog leaves the caller's object untouched.
        _LinkedQueries = Original.SydadexClone
        Me.LinkedQueries.Catalog = cat
        Me.LinkedQueries.ParameterDependent = Original.ParameterDependent
        ' A null predicate list becomes an empty one here, so the editor always has a collection
        ' to work on.
        _Predicates = New MultiPredicate(Me.LinkedQueries.Predicates.EmptyIfNull) With {.Catalog = cat}
        Me.StartSize = New System.Windows.Size(840, 640)
        Me.AcceptIconVisible = True
        Me.DataContext = New Clon(Me)
    End Sub
    Public ReadOnly Property NewQueryCommand As New Comando(Sub() NewQuery())
    Private Sub NewQuery()
        If TypeOf TreeLinkedQueries.NodoPadre Is NodeLinkedQueries Then
            TreeLinkedQueries.NodoPadre.Cast(Of NodeLinkedQueries).NewQuery()
        End If
    End Sub
    Public ReadOnly Property SelectedLinkedQueryNode As NodeLinkedQuery
        Get
            ' With nothing selected, the first top-level query node is used, or Nothing if there
            ' is none; a selected column resolves to its parent query; any other node type throws.
            Dim n = CType(TreeLinkedQueries.SelectedItem, Nodo)
            If n Is Nothing Then Return TreeLinkedQueries.Items.FirstOrDefaultOfType(Of NodeLinkedQuery)
            If TypeOf n Is NodeColumn Then Return CType(n.NodoPadre, NodeLinkedQuery)
            If TypeOf n Is NodeLinkedQuery Then Return CType(n, NodeLinkedQuery)
            Throw New NotImplementedException(String.Format(Sydadex.Common.Language.Literals.NoActionHasBeenImplementedForNodeOfTypeParameterBetweenQuotes, n.GetType.FullName))
        End Get
    End Property
    Public Sub RecibirObjeto(o As ICommonBusinessItem) Implements IBusinessItemReceiver.RecibirObjeto
        If TreeLinkedQueries?.NodoPadre Is Nothing Then Return
        ' With no queries yet, one is created so the dropped item has a target.
        If LinkedQueries.Items.EmptyIfNull.Count = 0 Then CType(TreeLinkedQueries.NodoPadre, NodeLinkedQueries).NewQuery()
        Dim queryNode = SelectedLinkedQueryNode
        If queryNode Is Nothing Then Return
        queryNode.DropBusinessItem(o)
    End Sub
    Public Overrides Function GuardarCambios() As Boolean
        ' A query that has sub-queries (non-empty Items) needs at least one key column; the check
        ' covers every descendant, not just the top level.
        Dim queriesWithoutKey = From lq In LinkedQueries.AllDescendants Where Not lq.Items.IsNullOrEmpty AndAlso Not lq.Columns.Any(Function(col) col.IsKey) Select lq.Name
        Dim duplicateNames = LinkedQueries.AllDescendants.Select(Function(lq) lq.Name).Duplicates
        ' The key check runs first, so when both problems exist only the missing-key message is
        ' shown.
        If queriesWithoutKey.IsNotEmpty Then
            UserInteraction.Box(String.Format(Sydadex.Common.Language.Literals.TheFollowingQueriesNeedAKeySinceContainSubQueries, String.Join(vbCrLf, queriesWithoutKey)))
            Return False
        End If
        If duplicateNames.IsNotEmpty Then
            UserInteraction.Box(String.Format(Sydadex.Common.Language.Literals.CannotBeQueriesWithSameName, String.Join(vbCrLf, duplicateNames)))
            Return False
        End If
        LinkedQueries.Predicates = Predicates.Predicates
        ' Serializing the clone and deserializing into Original updates the existing instance in
        ' place, so references the caller holds see the saved state.
        LinkedQueries.SydadexSerialize.SydadexDeserializeInto(Original)
        Return True
    End Function
    Public Shared Function EditLinkedQueries(lq As LinkedQueries, cat As ICommonCatalog) As Boolean
        Return VentanaBase.MostrarVentana(New PanelLinkedQueriesProperties(lq, cat))
    End Function
    Public Sub OnLocalizeBussinesItem() Implements IBusinessItemReceiver.OnLocalizeBussinesItem
    End Sub
    Public Function TreeViewCatalog() As System.Windows.Controls.TreeView Implements IControlWithCatalogView.TreeViewCatalog
        ' Returns Nothing when the catalog control is not present.
        Return controlCatalogo?.TreeViewCatalog
    End Function
End Class
End Namespace
