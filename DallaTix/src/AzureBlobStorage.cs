/*
 * Wraps an Azure storage-account profile behind calls for containers, browsing and blobs. Each of
 * those calls either does nothing or throws NotSupportedException. CreateClient is empty here, so
 * the constructor does complete after it keeps the profile and sets the shared static
 * message-manager field. Nested BlobType and CloudBlockBlob carry no data.
 */
using Microsoft.VisualBasic;
using System;
using System.IO;
using DorleTra;
using MELRADEXEnumLib;
using static MELRADEXEnumLib.MELRADEXEnums;


namespace DallaTix
{
	using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

	public class AzureBlobStorage
	{
		const string ModuleName = "AzureBlobStorage";

		AzureStorageAccountProfile m_Profile = null;

		
		public AzureBlobStorage ( MELRADEXCommon Common, AzureStorageAccountProfile ServerProf )
		{

			m_Profile = ServerProf;
			MELRADEXMsgManager4.cMELRADEX = Common;
			CreateClient();
		}


		/// <summary>
		/// The body is empty, so the call returns at once without any effect and without any error.
		/// </summary>
		public void CreateContainer ( string ContainerName )
		{

		}


		public void DeleteContainer ( string ContainerName )
		{

		}


		public bool ValidateContainer ( string ContainerName ) 
		{

			throw new NotSupportedException() ;
		}


		/// <summary>
		/// Request is not touched, so the caller's ref variable keeps the same object.
		/// </summary>
		public void EnumerateAzure ( ref ZendaTec.BrowseRequest Request )
		{

		}


		public void EnumerateContainers ( ref ZendaTec.BrowseRequest Request )
		{

		}



		void EnumerateContainer(ZendaTec.BrowseRequest Request)
		{

			throw new NotSupportedException() ;

		}



		public CloudBlockBlob GetBlockBlobReference( string ContainerName, string BlobName )
		{
			throw new NotSupportedException();

		}


		public bool DeleteBlob ( string ContainerName, string BlobName ) 
		{

			throw new NotSupportedException() ;

		}


		/// <summary>
		/// Every argument, BufSize included, is ignored before the throw.
		/// </summary>
		public Stream GetBlobStream ( string ContainerName, string BlobName, BlobType BlobType, AccessFlags AccessType, int BufSize )
		{

			throw new NotSupportedException() ;

		}


		private void CreateClient()
		{

		}


		public enum BlobType 
		{
		    
		    /// <summary>
		    /// This is the only member, so default(BlobType) equals dummy.
		    /// </summary>
		    dummy=0
		}


		public class CloudBlockBlob
		{

		}
	}
		
}
