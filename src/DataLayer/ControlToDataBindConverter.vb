' Type converter that offers the client IDs of GridView and DataList controls, taken from the
' first designer component cast as a Page, as dropdown choices, while still allowing free text
' entry.
Imports System
Imports System.ComponentModel
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace DataLayer
    Public Class ControlToDataBindConverter
        Inherits StringConverter
        Public Overrides Function GetStandardValuesSupported(ByVal context _
            As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(ByVal context _
            As ITypeDescriptorContext) As StandardValuesCollection

            Dim c As ControlCollection

            Dim items As New ArrayList()
            Dim i As Long
            'Use this method to return an ArrayList of ASP.NET Control Names on page for Drop Down List
            c = CType(context.Container.Components(0), Page).Controls

            ' Only the page's top-level Controls collection is scanned, so grids nested inside
            ' panels or other containers never appear in the list.
            For i = 0 To c.Count - 1
                If TypeOf (c(i)) Is GridView Or TypeOf (c(i)) Is DataList Then
                    items.Add(c(i).ClientID)
                End If
            Next

            Return New StandardValuesCollection(items)

        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context _
           As ITypeDescriptorContext) As Boolean
            ' Returning False lets the user type a name that is not in the list.
            Return False
        End Function
    End Class
End Namespace
