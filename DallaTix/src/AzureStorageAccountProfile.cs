/*
 * A plain settings holder for a storage account: an integer account type and four strings, each
 * kept in a private field behind a get/set property that stores and returns the value unchanged,
 * with no checks.
 */
namespace DallaTix
{
	public class AzureStorageAccountProfile
	{
		private int _AccountType;

		public int AccountType
		{
			get
			{
				return _AccountType;
			}
			set
			{
				_AccountType = value;
			}
		}

		private string _AccountName;

		public string AccountName
		{
			get
			{
				return _AccountName;
			}
			set
			{
				_AccountName = value;
			}
		}

		private string _AccessName;

		public string AccessName
		{
			get
			{
				return _AccessName;
			}
			set
			{
				_AccessName = value;
			}
		}

		private string _Reg1;

		public string Reg1
		{
			get
			{
				return _Reg1;
			}
			set
			{
				_Reg1 = value;
			}
		}

		private string _Reg2;

		public string Reg2
		{
			get
			{
				return _Reg2;
			}
			set
			{
				_Reg2 = value;
			}
		}
	}
}
