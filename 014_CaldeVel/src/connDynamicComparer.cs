/*
 * Orders connDynamicArray items by their Value string, comparing them as doubles when both parse
 * and as strings otherwise.
 */
using System;
using System.Collections;

namespace CaldeVel
{
	internal sealed class connDynamicComparer : IComparer
	{
		public connDynamicComparer() {}
		/// <summary>
		/// Both arguments must be connDynamicArray; anything else throws InvalidCastException.
		/// </summary>
		public int Compare( object A,  object B)
		{
			string  stobjA = ((connDynamicArray)A).Value;
			string  stobjB = ((connDynamicArray)B).Value;
			double objA = 0;
			double objB = 0;
			bool dA = true, dB = true;
			try
			{
				objA = double.Parse(stobjA);
			}
			catch(Exception)
			{
				dA = false;
			}
			try
			{
				objB = double.Parse(stobjB);
			}
			catch(Exception)
			{
				dB = false;
			}

			// Numbers come before text, so every pair is ordered the same way; two texts compare
			// as strings.
			if (dA != dB)
				return dA ? -1 : 1;
			if (!dA)
				return stobjA.CompareTo(stobjB);
			else
			{
				if (objA<objB)
					return -1;
				else if (objA==objB)
					return 0;
				else
					return 1;
			}
		}

		/// <summary>
		/// Values that parse to the same number are equal here, so "1" and "1.0" compare as 0.
		/// </summary>
		public bool Equals( Object A,  Object B)
		{
			return this.Compare(A, B) == 0;
		}
	}
}
