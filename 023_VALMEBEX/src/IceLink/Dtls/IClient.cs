/*
 * Contract for a DTLS client: Open returns an Error, Send and Receive pass packets, and results
 * reach the caller through write-only callbacks.
 */
namespace VALMEBEX.IceLink.Dtls {
	internal interface IClient {
		int SelectedSrtpProtectionProfile {
			get;
		}

		Action1<DataBuffer> OnDataDecrypted {
			set;
		}

		Action1<DataBuffer> OnKeyingMaterialAvailable {
			set;
		}

		Action1<System.Exception> OnError {
			set;
		}

		Error Open();

		void Send(DataBuffer packet);

		void Receive(DataBuffer packet);

		void Close();

		byte[] GetKeyingMaterial();
	}
}
