{
//USER_CODE
}
