''' <summary>
''' Permite definir que tipos de operaciones se pueden utilizar en los webforms y objetos de datos.
''' </summary>
Public Enum enLayoutType
    'Si se crea una interface tablet/desktop/mobile, habria que modificar este archivo para agregar las opciones,
    'y agregar al config con las medidas de los tamaños correspondientes.
    NA = -1
    ''' <summary>
    ''' The values are not sequential, so converting to Integer gives 0, 800 and 300.
    ''' </summary>
    Regular = 0
    Tablet = 800
    Mobile = 300

End Enum
