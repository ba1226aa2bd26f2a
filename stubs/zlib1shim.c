/* Stand-in for the Windows zlib1.dll as 007 ZipUtil declares it: compress/uncompress with 32-bit
   int lengths (the Windows uLong), handed on to the system zlib, whose uLong is 64-bit on LP64. */
extern int compress2(unsigned char *dest, unsigned long *destLen, const unsigned char *src, unsigned long srcLen, int level);
extern int uncompress2(unsigned char *dest, unsigned long *destLen, const unsigned char *src, unsigned long *srcLen);

int compress(unsigned char *dest, int *destLen, const unsigned char *src, int srcLen)
{
    unsigned long d = (unsigned int)*destLen;
    int rc = compress2(dest, &d, src, (unsigned long)(unsigned int)srcLen, -1);
    *destLen = (int)d;
    return rc;
}

int uncompress(unsigned char *dest, int *destLen, const unsigned char *src, int srcLen)
{
    unsigned long d = (unsigned int)*destLen, s = (unsigned int)srcLen;
    int rc = uncompress2(dest, &d, src, &s);
    *destLen = (int)d;
    return rc;
}
