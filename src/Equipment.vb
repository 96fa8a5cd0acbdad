''' <summary>
''' Lists the kinds of card and device, with Undefined as the zero default.
''' </summary>
Public Enum Equipment
    Undefined = 0
    DriverCard = 1
    WorkshopCard = 2
    ControlCard = 3
    CompanyCard = 4
    ManufacturingCard = 5
    VehicleUnit = 6
    MotionSensor = 7
End Enum
