/*
 * Contract for a DTLS server with the same members as the client: Open returns an Error, packets
 * pass through Send and Receive, and results reach write-only callbacks.
 */
namespace VALMEBEX.IceLink.Dtls {
	internal interface IServer {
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
