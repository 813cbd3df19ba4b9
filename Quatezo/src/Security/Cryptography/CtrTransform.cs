using System;
using System.Security.Cryptography;

namespace Quatezo.Security.Cryptography
{
	/// <summary>
	/// Counter mode over a block cipher's ECB encryptor (RFC 4344, section 4): each block of data
	/// is XORed with the encrypted counter, and the counter, a big-endian number, then grows by
	/// one. Encryption and decryption are the same; whole blocks only.
	/// </summary>
	internal sealed class CtrTransform : ICryptoTransform
	{
		private readonly ICryptoTransform _ecb;
		private readonly byte[] _counter;
		private readonly byte[] _stream;

		public CtrTransform(SymmetricAlgorithm cipher, byte[] key, byte[] counter)
		{
			cipher.Mode = CipherMode.ECB;
			cipher.Padding = PaddingMode.None;
			_ecb = cipher.CreateEncryptor(key, null);
			_counter = (byte[])counter.Clone();
			_stream = new byte[_counter.Length];
		}

		public int InputBlockSize
		{
			get { return _counter.Length; }
		}

		public int OutputBlockSize
		{
			get { return _counter.Length; }
		}

		public bool CanTransformMultipleBlocks
		{
			get { return true; }
		}

		public bool CanReuseTransform
		{
			get { return false; }
		}

		public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset)
		{
			for (int done = 0; done < inputCount; done += _counter.Length)
			{
				_ecb.TransformBlock(_counter, 0, _counter.Length, _stream, 0);
				for (int i = 0; i < _counter.Length && done + i < inputCount; i++)
					outputBuffer[outputOffset + done + i] = (byte)(inputBuffer[inputOffset + done + i] ^ _stream[i]);
				for (int i = _counter.Length - 1; i >= 0 && ++_counter[i] == 0; i--)
				{
				}
			}
			return inputCount;
		}

		public byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount)
		{
			var output = new byte[inputCount];
			TransformBlock(inputBuffer, inputOffset, inputCount, output, 0);
			return output;
		}

		public void Dispose()
		{
			_ecb.Dispose();
		}
	}
}
