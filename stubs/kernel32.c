/* Stand-in for Kernel32's GetSystemWow64DirectoryA, loaded with LD_PRELOAD: it answers as a
 * Windows without a WOW64 folder, which returns 0 and leaves the buffer as it is. */
unsigned int GetSystemWow64DirectoryA(char *buffer, unsigned int size) {
	(void)buffer;
	(void)size;
	return 0;
}
