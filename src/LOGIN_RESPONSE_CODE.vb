''' <summary>
''' Implicit values 0 to 13 in declaration order, so inserting a code shifts the later ones; the
''' default 0 is UNKNOWN_USERCODE.
''' </summary>
Public Enum LOGIN_RESPONSE_CODE As Integer
    '  list of all response codes from the server after a login was done
    UNKNOWN_USERCODE 'Usercode is neither superuser nor normal user
    NO_ACCESS_FOR_CONFIGURATION 'The user should login with LOGIN configuration and he isn't allowed to do that
    NO_USER_XML 'No user.xml file was found 
    OTHER_ERROR 'Some other error occured, look into the logfile.
    USER_NOT_YET_ACTIVE 'User is not active yet
    ''' <summary>
    ''' The success codes are 5 and 10, placed between failure codes, so no range check tells
    ''' success from failure.
    ''' </summary>
    VALID_LOGIN_WITH_USERCODE ' The user used the superuser usercode '*******'
    USER_BLOCKED 'The user state is checked and is blocked
    USER_NOT_ACTIVE_ANYMORE 'User state shows, that he is not longer active
    NO_DAYCODE_ENTERED 'If requested, the daycode has to be entered
    USER_NOT_IN_SERVICE 'The user is not in his allowed serivice time
    VALID_LOGIN_WITH_USERNAME_PASSWORD ' The user used a valid combination of username and password
    INVALID_USER_NAME 'The user used an invalid user name (no username and password login yet done)
    INVALID_PASSWORD 'The user used an invalid usercode (no username and password login yet done)
    AUTHENTICATION_REQUIRED ' Panel commands require real authentication, not only comparison with usercode.
    ALWAYS_ACCESS = 99
End Enum
