using System;

namespace Zenlavan.Xiph
{
	/// <summary>
	/// An <see cref="Enum"/> of the possible header types of an ogg header.
	/// </summary>
	/// <remarks>
	/// From Xiph.org:
	/// <list type="bullet">
	/// <item><see cref="FreshPaquetInContinuedLogicalBitstream"/></item>
	/// <item><see cref="ContinuedPaquetInContinuedLogicalBitstream"/></item>
	/// <item><see cref="FreshPaquetInNewLogicalBitstream"/></item>
	/// <item><see cref="FreshPaquetInLastLogicalBitstream"/></item>
	/// <item><see cref="ContinuedPaquetInLastLogicalBitstream"/></item>
	/// <item><see cref="StartAndEndLogicalBitstream"/></item>
	/// </list>
	/// </remarks>
	public enum OggHeaderType : byte
	{
		FreshPaquetInContinuedLogicalBitstream = 0x00,
		ContinuedPaquetInContinuedLogicalBitstream = 0x01,
		FreshPaquetInNewLogicalBitstream = 0x02,
		FreshPaquetInLastLogicalBitstream = 0x04,
		ContinuedPaquetInLastLogicalBitstream = 0x05,
		StartAndEndLogicalBitstream = 0x06,
	}
}
