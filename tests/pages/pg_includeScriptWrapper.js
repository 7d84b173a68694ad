/* Pg app file whose name ends like the library's wrapper */ //USER_CODE
