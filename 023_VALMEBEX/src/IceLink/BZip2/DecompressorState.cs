/*
 * Decoder states, numbered from 1, covering end of input, block start and random or non-random
 * parts A to C.
 */
namespace VALMEBEX.IceLink.BZip2 {
	internal enum DecompressorState {
		EOF = 1,
		START_BLOCK = 2,
		RAND_PART_A = 3,
		RAND_PART_B = 4,
		RAND_PART_C = 5, 
		NO_RAND_PART_A = 6,
		NO_RAND_PART_B = 7,
		NO_RAND_PART_C = 8 
	}
}
