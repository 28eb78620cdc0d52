/*
 * Declares LED colour and LED state enumerations and a platform contract for driving LEDs, screen
 * brightness, external 5V and 3V supplies and reading a unit identifier.
 */
using System;

namespace CALNORA.RS.Calravel.Framework.Platform
{
	public enum LedColour
	{
		eBLUE,
		eRED,
		eAMBER,
		eGREEN
	};

	public enum LedState
	{
		eOFF,
		eON,
		eFLASH,
		eINVERT
	};

	public interface IPdkPlatform
	{
		void SetLed( LedColour eLedColour , LedState eLedState ) ;
		bool SetBrightness( Int32 nPercentage ) ;
		bool GetBrightness( ref Int32 rnPercentage ) ;
		bool SetExternal5V( bool bOn ) ;
		bool SetExternal3V( bool bOn ) ;
        byte[] GetUnitId();
    }
}
