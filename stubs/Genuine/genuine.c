/* Stand-in for Genuine.dll, the driver of the HASP dongle, a device that is not here.
   It answers as a machine with no key attached: login and read fail, logout does nothing. */
#define NO_KEY_ATTACHED 7

short HaspLogin(short feature) { (void)feature; return NO_KEY_ATTACHED; }
short HaspLogout(void) { return 0; }
short HaspRead(unsigned char *buffer) { (void)buffer; return NO_KEY_ATTACHED; }
void SetHaspType(short haspType) { (void)haspType; }
