/*
 * Wraps an S3 storage profile behind calls for buckets, browsing and file access, and each of
 * those calls throws NotSupportedException. The constructor first writes the common object into a
 * static message-manager field. It then keeps the profile and calls CreateClient. CreateClient
 * throws, so building an AmazonS3 always throws, but only after the static field has already been
 * replaced. AmazonS3Profile only carries three strings.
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

	public class AmazonS3
	{

		const string ModuleName = "AmazonS3";

		AmazonS3Profile m_Profile;

		public AmazonS3 (AmazonS3Profile Profile, MELRADEXCommon Common )
		{
			// The field is static, so it holds whichever Common was passed most recently, across
			// all instances and both storage classes, even when construction then fails.
			MELRADEXMsgManager4.cMELRADEX = Common;

			m_Profile = Profile;
			// The exception raised here leaves the constructor, so no caller ever receives an
			// instance.
			CreateClient();
		}

		public void CreateBucket( string BucketName )
		{

			throw new NotSupportedException();

		}

		public void DeleteBucket( string BucketName )
		{
			throw new NotSupportedException();
		}

		public void EnumerateS3( ref ZendaTec.BrowseRequest Request )
		{

			throw new NotSupportedException();

		}


		void EnumerateBuckets(ref ZendaTec.BrowseRequest Request)
		{
			throw new NotSupportedException();
		}

		void EnumerateFolders(ref ZendaTec.BrowseRequest Request)
		{

			throw new NotSupportedException();

		}

		public S3FileInfo GetS3FileInfo(string BucketName, string FileName)
		{
			throw new NotSupportedException();

		} 

		public Stream GetS3FileStream(string BucketName, string FileName, AccessFlags AccessType)
		{
			throw new NotSupportedException();
		}

		private void CreateClient()
		{
			throw new NotSupportedException();
		}

		public class S3FileInfo
		{

		}
	}
	
	public class AmazonS3Profile
	{

		/// <summary>
		/// The backing fields start out null, and the setters store any value, including null or
		/// empty, without any check.
		/// </summary>
		private string _AccessKeyId;

		public string AccessKeyId
		{
			get
			{
				return _AccessKeyId;
			}
			set
			{
				_AccessKeyId = value;
			}
		}

		private string _AccessKey;

		public string AccessKey
		{
			get
			{
				return _AccessKey;
			}
			set
			{
				_AccessKey = value;
			}
		}

		private string _RegionName;

		public string RegionName
		{
			get
			{
				return _RegionName;
			}
			set
			{
				_RegionName = value;
			}
		}
	}
}
