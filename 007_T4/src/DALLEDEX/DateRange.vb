Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Collections.Generic

Namespace DALLEDEX
''' <summary>
''' Represents an inclusive date range.
''' </summary>
''' <remarks></remarks>
Public Class DateRange
#Region " Delare Members "
    ''' <summary>
    ''' Dates are stored as given, including time of day and reversed order. Normalizing happens
    ''' only where a method asks for it.
    ''' </summary>
    Private mdtStartDate As Date, mdtEndDate As Date, mbIsEmpty As Boolean

    ''' <summary>
    ''' The only empty instance, since the parameterless constructor is private and the public
    ''' constructor clears the empty flag. Its dates are Date.MinValue.
    ''' </summary>
    Public Shared ReadOnly Empty As DateRange = New DateRange()
#End Region

#Region " Shared Methods "
    Public Shared Function GetDate(ByVal pdtDate As Date) As Date
        ' Removes time portion from date.
        Return New Date(pdtDate.Year, pdtDate.Month, pdtDate.Day, 0, 0, 0, 0)
    End Function

#End Region

#Region " New "
    ''' <summary>
    ''' Constructs an empty date range.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
        mbIsEmpty = True
    End Sub

    ''' <summary>
    ''' Constructs a date range using non-normalized dates.
    ''' </summary>
    ''' <param name="pdtStartDate">StartDate</param>
    ''' <param name="pdtEndDate">EndDate</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date)
        ' set default values 
        MyClass.New()
        mdtStartDate = pdtStartDate
        mdtEndDate = pdtEndDate
        mbIsEmpty = False
    End Sub
#End Region

#Region " IsEmpty "
    ''' <summary>
    ''' Gets if the date range is empty.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return mbIsEmpty
        End Get
    End Property
#End Region

#Region " Count "
    ''' <summary>
    ''' Gets the number distinct dates in the range.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Count is 1 for single date</remarks>
    Public ReadOnly Property Count() As Integer
        Get
            If mbIsEmpty Then
                Return 0
            Else
                ' Counts whole days between the stored values, plus one. 3 to 5 January gives 3, a
                ' reversed 5 to 3 January gives -1, and 1 January 18:00 to 2 January 06:00 gives
                ' 1.
                Return (mdtEndDate - mdtStartDate).Days + 1
            End If
        End Get
    End Property
#End Region

#Region " StartDate "
    ''' <summary>
    ''' Gets the start date of the range.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property StartDate() As Date
        Get
            Return mdtStartDate
        End Get
    End Property
#End Region

#Region " EndDate "
    ''' <summary>
    ''' Gets the end date of the range.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property EndDate() As Date
        Get
            Return mdtEndDate
        End Get
    End Property
#End Region

#Region " IsNormal "
    ''' <summary>
    ''' Gets if the date range is normalized.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsNormal() As Boolean
        Get
            ' True for Empty, whose dates are both Date.MinValue.
            Return mdtEndDate >= mdtStartDate
        End Get
    End Property
#End Region

#Region " Contains "
    ''' <summary>
    ''' Returns if the date range contains a specific date.
    ''' </summary>
    ''' <param name="pdtDate">Date</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Contains(ByVal pdtDate As Date) As Boolean
        ' Only the argument is cut to midnight. The stored dates are compared as they are, so a
        ' start of 1 January 09:00 does not contain 1 January. A reversed range contains no date.
        pdtDate = DateRange.GetDate(pdtDate)
        Return Not (pdtDate < Me.mdtStartDate OrElse pdtDate > Me.mdtEndDate)
    End Function

#End Region

#Region " Intersects "
    ''' <summary>
    ''' Returns if the date range intersects the specified date range, including shared end points.
    ''' </summary>
    ''' <param name="poRng">DateRange</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Intersects(ByVal poRng As DateRange) As Boolean
        ' Covers ranges that overlap at either end and this range lying inside the other. For
        ' example, 5-10 against 1-20 intersects even though neither end of the other range falls
        ' in this one. Empty flags are not checked here.
        Return Me.Contains(poRng.StartDate) OrElse Me.Contains(poRng.EndDate) OrElse (Me.StartDate >= poRng.StartDate AndAlso Me.EndDate <= poRng.EndDate)
    End Function

#End Region

#Region " Expanded "
    ''' <summary>
    ''' Gets a  range expanded to include a specified date.
    ''' </summary>
    ''' <param name="pdtDate">Date</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Expanded(ByVal pdtDate As Date) As DateRange
        Return Expanded(New DateRange(pdtDate, pdtDate))
    End Function

    ''' <summary>
    ''' Gets a new date range expanded to include the specified date range.
    ''' </summary>
    ''' <param name="poRng">DateRange</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Expanded(ByVal poRng As DateRange) As DateRange
        ' Empty ranges act as the identity. The existing instance is returned rather than a copy,
        ' and no member changes a DateRange after construction.
        If Me.IsEmpty AndAlso Not poRng.IsEmpty Then
            Return poRng
        ElseIf Not Me.IsEmpty AndAlso poRng.IsEmpty Then
            Return Me
        ElseIf Me.IsEmpty AndAlso poRng.IsEmpty Then
            Return Me
        End If

        ' Both sides are normalized so the earliest start and the latest end can be taken. 10-5
        ' expanded with 12 gives 5-12, and the result is always normal.
        Dim thisRange As DateRange = Me.Normalized()
        Dim otherRange As DateRange = poRng.Normalized()
        Dim startRange As Date = If(otherRange.StartDate.CompareTo(thisRange.StartDate) < 0, otherRange.StartDate, thisRange.StartDate)
        Dim endRange As Date = If(otherRange.EndDate.CompareTo(thisRange.EndDate) > 0, otherRange.EndDate, thisRange.EndDate)
        Return New DateRange(startRange, endRange)
    End Function

#End Region

#Region " Normalized "
    ''' <summary>
    ''' Gets a new normalized date range.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Normalized() As DateRange
        ' Returns this instance when it is already normal, otherwise a new one.
        Return If(Me.IsNormal, Me, Reversed())
    End Function

#End Region

#Region " Reversed "
    ''' <summary>
    ''' Gets a new date range with the start and end date reversed.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Reversed() As DateRange
        Return New DateRange(mdtEndDate, mdtStartDate)
    End Function

#End Region

#Region " == "
    ''' <summary>
    ''' Predicate for testing equality.
    ''' </summary>
    ''' <param name="obj">Compare to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim poRng As DateRange = TryCast(obj, DateRange)
        If poRng Is Nothing Then Return False
        ' Any two empty ranges are equal. Otherwise only the stored dates count, in their stored
        ' order.
        If poRng.mbIsEmpty AndAlso mbIsEmpty Then Return True
        If poRng.mdtStartDate <> Me.mdtStartDate OrElse poRng.mdtEndDate <> Me.mdtEndDate Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Hash Code for equality testing.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetHashCode() As Integer
        Return mdtStartDate.GetHashCode() Xor mdtEndDate.GetHashCode()
    End Function

#End Region

#Region " To String "
    ''' <summary>
    ''' Returns the String representation.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        If Me.IsEmpty Then
            Return "<Empty>"
        Else
            ' The "/" in the format is the current culture's date separator, and the time of day
            ' is not shown.
            Return String.Format("{0:MM/dd/yyyy} to {1:MM/dd/yyyy}", Me.mdtStartDate, Me.mdtEndDate)
        End If
    End Function

#End Region

#Region " Intersection "
    ''' <summary>
    ''' Find intersection of two Date Ranges, including shared end points.
    ''' </summary>
    ''' <param name="poRng1"></param>
    ''' <param name="poRng2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Intersection(ByVal poRng1 As DateRange, ByVal poRng2 As DateRange) As DateRange
        If poRng1.IsEmpty OrElse poRng2.IsEmpty OrElse Not poRng1.Intersects(poRng2) Then
            Return DateRange.Empty
        Else
            ' Takes the later start and the earlier end, so 1-10 and 5-20 give 5-10. Inputs are
            ' used as stored, not normalized.
            Dim pdtStartDate As Date = If((poRng1.StartDate > poRng2.StartDate), poRng1.StartDate, poRng2.StartDate)
            Dim pdtEndDate As Date = If((poRng1.EndDate < poRng2.EndDate), poRng1.EndDate, poRng2.EndDate)
            Return New DateRange(pdtStartDate, pdtEndDate)
        End If
    End Function

#End Region

#Region " Remove "
    ''' <summary>
    ''' Removes the specified DateRanges.
    ''' </summary>
    ''' <param name="r1">Parent</param>
    ''' <param name="r2">Remove this</param>
    ''' <returns>Resulting array</returns>
    Public Shared Function Remove(ByVal r1 As DateRange, ByVal r2 As DateRange) As DateRange()
        ''if the ranges do not overlap, just return the original
        If Not r1.Intersects(r2) Then
            Return New DateRange() {r1}
        End If

        ' Subtracts r2 from r1 in whole days, giving zero, one or two ranges. 1-10 minus 4-6 gives
        ' 1-3 and 7-10, and 1-10 minus 1-20 gives an empty array. When the two do not intersect,
        ' r1 itself is returned.
        Dim results As New List(Of DateRange)

        'Get the first part, if any.
        Dim firstPart As New DateRange(r1.StartDate, r2.StartDate.AddDays(-1))

        If firstPart.IsNormal Then
            results.Add(firstPart)
        End If

        'Get the last part, if any.
        Dim lastPart As New DateRange(r2.EndDate.AddDays(1), r1.EndDate)

        If lastPart.IsNormal Then
            results.Add(lastPart)
        End If

        'Return either one if only one or  two.
        Return results.ToArray()
    End Function

#End Region

#Region " Operators "
    ''' <summary>
    ''' Tests for equality between two date ranges.
    ''' </summary>
    ''' <param name="poRng1">DateRange</param>
    ''' <param name="poRng2">DateRange</param>
    ''' <returns>True if the ranges are equal, false otherwise</returns>
    Public Shared Operator =(ByVal poRng1 As DateRange, ByVal poRng2 As DateRange) As Boolean
        ' Also True when both are Nothing. If exactly one is Nothing, the result is False.
        If Object.ReferenceEquals(poRng1, poRng2) Then Return True
        If poRng1 Is Nothing OrElse poRng2 Is Nothing Then Return False
        If poRng1.mbIsEmpty AndAlso poRng2.mbIsEmpty Then Return True
        If poRng1.mdtStartDate <> poRng2.mdtStartDate OrElse poRng1.mdtEndDate <> poRng2.mdtEndDate Then Return False

        Return True
    End Operator

    Public Shared Operator <>(ByVal poRng1 As DateRange, ByVal poRng2 As DateRange) As Boolean
        Return Not (poRng1 = poRng2)
    End Operator
#End Region

End Class
End Namespace
