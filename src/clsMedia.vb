'' Represents a collection of values.  Calculates the average (mean) of
'' the collection of numbers.

Public Class clsMedia
    Private m_Total As Double
    Private m_Count As Long
    Private m_TotalWnXn As Double
    Private m_TotalWn As Double


    '' Reset the object instance
    Private Sub Class_Initialize()
        Clear()
    End Sub

    '' Add a new value to the collection
    Public Sub add(ByVal xn As Double)
        ' Plain and weighted totals are kept apart; add feeds only arithmeticMean.
        m_Total = m_Total + xn
        m_Count = m_Count + 1
    End Sub

    '' Add a new value to the collection, with weight factor
    Public Sub addWeighted(ByVal xn As Double, ByVal Wn As Double)
        m_TotalWnXn = m_TotalWnXn + (Wn * xn)
        m_TotalWn = m_TotalWn + Wn
    End Sub

    ''' <summary>
    ''' Adds to the product sum but not the weight sum: addWeighted(10, 2) then addWeighted2(5, 1)
    ''' gives (20 + 5) / 2 = 12.5.
    ''' </summary>
    Public Sub addWeighted2(ByVal xn As Double, ByVal Wn As Double)
        m_TotalWnXn = m_TotalWnXn + (Wn * xn)
    End Sub

    '' Calculate the arithmetic mean of the values in the collection
    Public Function arithmeticMean() As Double

        ' Returns 0 when no values were added.
        If (m_Count > 0) Then
            arithmeticMean = m_Total / m_Count
        End If

    End Function

    '' Reset count and totals, removing all items from the collection
    Public Sub Clear()
        m_Total = 0
        m_Count = 0
        m_TotalWnXn = 0
        m_TotalWn = 0
    End Sub

    '' Return the total of Wn fields stored
    Public Function getWn() As Double
        getWn = m_TotalWn
    End Function

    '' Return the total of Wn*xn fields stored
    Public Function getWnXn() As Double
        getWnXn = m_TotalWnXn
    End Function

    '' Calculate the weighted mean of the values in the collection
    '' (each item has a weight associated with it)
    Public Function weightedMean() As Double

        ' Returns 0 when the weight total is zero or negative.
        If (m_TotalWn > 0) Then
            weightedMean = m_TotalWnXn / m_TotalWn
        End If

    End Function
End Class
