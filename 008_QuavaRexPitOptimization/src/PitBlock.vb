''' <summary>
''' One block of the block model. Every property is a plain auto-property with no checks, so a
''' negative weight or cost, any recovery value or any angle is kept exactly as set. Position is
''' held as whole numbers, while tonnage, grade, recovery, costs and angle are single-precision
''' values.
''' </summary>
Public Class PitBlock
    ''' <summary>
    ''' Get or set the block's x position
    ''' </summary>
    ''' <returns>an <c>Integer</c> representing a horizontal displacement along 
    ''' the model's Easting</returns>
    Public Property X As Integer
    ''' <summary>
    ''' Get or set the block's y position
    ''' </summary>
    ''' <returns>an <c>Integer</c> representing a horizontal displacement along the 
    ''' model's Northing</returns>
    Public Property Y As Integer
    ''' <summary>
    ''' Get or set the block's z position
    ''' </summary>
    ''' <returns>an <c>integer</c> representing the level of the block.</returns>
    Public Property Z As Integer
    ''' <summary>
    ''' Get or set the block's weight
    ''' </summary>
    ''' <returns>a <c>Float</c> representing the block's weight</returns>
    Public Property Weight As Single
    ''' <summary>
    ''' Get or set the block's grade
    ''' </summary>
    ''' <returns>a <c>Float</c> value representing the grade value for a 
    ''' given block</returns>
    Public Property Grade As Single
    ''' <summary>
    ''' Get or set a block's recovery
    ''' </summary>
    ''' <returns>a <c>Float</c> value representing the percentage of material
    ''' which will recovered during processing</returns>
    Public Property Recovery As Single
    ''' <summary>
    ''' Get or set the block's waste cost
    ''' </summary>
    ''' <returns>a <c>Float</c> value representing the cost to move a ton of
    ''' material</returns>
    Public Property WasteCost As Single
    ''' <summary>
    ''' Get or set the block's ore cost
    ''' </summary>
    ''' <returns>a <c>Float</c> value representing the cost to mine a ton of
    ''' material</returns>
    Public Property OreCost As Single
    ''' <summary>
    ''' Get or set the block's plant cost
    ''' </summary>
    ''' <returns>a <c>Float</c> value representing the cost to process a ton
    ''' of material</returns>
    Public Property PlantCost As Single
    ''' <summary>
    ''' Get or set the block's angle
    ''' </summary>
    ''' <returns>a <c>Float</c> value representing the angle that slices
    ''' should adhere to</returns>
    Public Property Angle As Single
    ''' <summary>
    ''' Unlike the other properties this has no summary. It is stored as set and is not worked
    ''' out here from grade, recovery or the costs.
    ''' </summary>
    Public Property InitialValue As Single
End Class
