// Stand-in for libsquish.dll, the Windows DXT compressor that TextureImporting.EncodeDXT calls.
// It exports CompressImage in the form that Declare gives and hands the work on to Debian's
// libsquish (packages libsquish0 and libsquish-dev).
#include <squish.h>
#include <omp.h>

extern "C" void CompressImage(const int* rgba, int width, int height, void* blocks, int flags)
{
    // The caller's flag 16 asks for the fast range fit, which this libsquish calls
    // kColourRangeFit; in this libsquish 16 would mean BC5.
    int squishFlags = flags & (squish::kDxt1 | squish::kDxt3 | squish::kDxt5);
    if (flags & 16) squishFlags |= squish::kColourRangeFit;
    // One thread: with libsquish's OpenMP worker threads running, mono crashes when the
    // process exits.
    omp_set_num_threads(1);
    squish::CompressImage(reinterpret_cast<const squish::u8*>(rgba), width, height, blocks, squishFlags);
}
