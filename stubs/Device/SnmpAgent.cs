// Part of the device stand-in: an SNMP v1 agent on UDP 161 of the device's address (stands in
// for the device's own agent). It holds sysName, sysLocation, sysObjectID and the vendor network
// objects (IPv4 row 1 of both vendor trees, the IPv6 objects) that the SNMP library reads and
// sets, changes what it holds on a set, answers noSuchName for an unknown or read-only object,
// badValue for a wrong type or value, and nothing at all for a wrong community.
// The address it holds is only stored: the agent keeps listening where it started.
// Settings: --community (default public; gets and sets), --writecommunity (default: community),
// --sysobjectid, --sysname, --syslocation, --ip, --subnet, --gateway, --useboot, --bootprotocol,
// --ipversion, --ipv6auto, --ipv6global, --ipv6local, --ipv6router, --ipv6prefix; --ipv6 off
// leaves the IPv6 objects out (a device without IPv6 answers noSuchName for them).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Stubs.Device
{
	public static class SnmpAgent
	{
		private const byte TAG_INTEGER = 0x02, TAG_OCTETS = 0x04, TAG_NULL = 0x05, TAG_OID = 0x06, TAG_IPADDRESS = 0x40;
		private const byte PDU_GET = 0xA0, PDU_RESPONSE = 0xA2, PDU_SET = 0xA3;
		private const int NO_ERROR = 0, NO_SUCH_NAME = 2, BAD_VALUE = 3;

		private class MibEntry
		{
			public byte Tag;
			public byte[] Content;
			public Func<byte[], bool> Check;	// null: read-only
		}

		private static readonly object m_Lock = new object();
		private static readonly Dictionary<string, MibEntry> m_Mib = new Dictionary<string, MibEntry>();
		private static string m_sCommunity;
		private static string m_sWriteCommunity;

		public static void Start(DeviceSettings settings)
		{
			try
			{
				m_sCommunity = settings.Get("community", "public");
				m_sWriteCommunity = settings.Get("writecommunity", m_sCommunity);
				Fill(settings);
				UdpClient udp = new UdpClient(new IPEndPoint(IPAddress.Parse(settings.Address), 161));
				Thread thread = new Thread(() => Serve(udp));
				thread.IsBackground = true;
				thread.Start();
				Console.WriteLine("snmp agent on udp " + settings.Address + ":161, community " + m_sCommunity);
			}
			catch (Exception ex)
			{
				Console.WriteLine("snmp agent not started: " + ex.Message);
			}
		}

		private static void Fill(DeviceSettings settings)
		{
			Func<byte[], bool> octets = v => v.Length <= 255;
			Func<byte[], bool> ipv4 = v => v.Length == 4;
			Func<byte[], bool> mask = v => v.Length == 4 && IsMask(v);
			Func<byte[], bool> byteValue = v => IntOf(v) >= 0 && IntOf(v) <= 255;
			Func<byte[], bool> ipv6 = v => v.Length == 16;

			Add("1.3.6.1.2.1.1.2.0", TAG_OID, OidContent(settings.Get("sysobjectid", "1.3.6.1.4.1.18334.1.1.1.2.1.100.1")), null);
			Add("1.3.6.1.2.1.1.5.0", TAG_OCTETS, Encoding.UTF8.GetBytes(settings.Get("sysname", "MFP-Loopback")), octets);
			Add("1.3.6.1.2.1.1.6.0", TAG_OCTETS, Encoding.UTF8.GetBytes(settings.Get("syslocation", "Room 1")), octets);
			foreach (string sTree in new[] { "1.3.6.1.4.1.18334", "1.3.6.1.4.1.2590" })
			{
				string sRow = sTree + ".1.1.2.1.5.7.1.1.1.";
				Add(sRow + "3.1", TAG_IPADDRESS, IPAddress.Parse(settings.Get("ip", settings.Address)).GetAddressBytes(), ipv4);
				Add(sRow + "4.1", TAG_IPADDRESS, IPAddress.Parse(settings.Get("subnet", "255.255.255.0")).GetAddressBytes(), mask);
				Add(sRow + "5.1", TAG_IPADDRESS, IPAddress.Parse(settings.Get("gateway", "127.0.0.254")).GetAddressBytes(), ipv4);
				Add(sRow + "6.1", TAG_INTEGER, IntContent(settings.GetInt("useboot", 0)), byteValue);
				Add(sRow + "7.1", TAG_INTEGER, IntContent(settings.GetInt("bootprotocol", 17)), byteValue);
			}
			if (settings.Get("ipv6", "on") == "off")
			{
				return;
			}
			string sV6 = "1.3.6.1.4.1.18334.1.1.2.1.5.7.1.";
			Add(sV6 + "3.0", TAG_INTEGER, IntContent(settings.GetInt("ipversion", 3)), null);
			Add(sV6 + "4.1.2.1", TAG_INTEGER, IntContent(settings.GetInt("ipv6auto", 1)), v => IntOf(v) == 1 || IntOf(v) == 2);
			Add(sV6 + "4.1.3.1", TAG_OCTETS, IPAddress.Parse(settings.Get("ipv6global", "fd00::12")).GetAddressBytes(), ipv6);
			Add(sV6 + "4.1.4.1", TAG_OCTETS, IPAddress.Parse(settings.Get("ipv6local", "fe80::12")).GetAddressBytes(), ipv6);
			Add(sV6 + "4.1.5.1", TAG_OCTETS, IPAddress.Parse(settings.Get("ipv6router", "fe80::1")).GetAddressBytes(), ipv6);
			Add(sV6 + "4.1.6.1", TAG_INTEGER, IntContent(settings.GetInt("ipv6prefix", 64)), v => IntOf(v) >= 0 && IntOf(v) <= 128);
		}

		private static void Add(string sOid, byte tag, byte[] content, Func<byte[], bool> check)
		{
			m_Mib[sOid] = new MibEntry { Tag = tag, Content = content, Check = check };
		}

		private static bool IsMask(byte[] v)
		{
			uint n = (uint)(v[0] << 24 | v[1] << 16 | v[2] << 8 | v[3]);
			uint inverted = ~n;
			return (inverted & (inverted + 1)) == 0;
		}

		private static void Serve(UdpClient udp)
		{
			while (true)
			{
				IPEndPoint remote = new IPEndPoint(IPAddress.Any, 0);
				byte[] request;
				try
				{
					request = udp.Receive(ref remote);
				}
				catch (SocketException)
				{
					continue;
				}
				try
				{
					byte[] reply = Answer(request);
					if (reply != null)
					{
						udp.Send(reply, reply.Length, remote);
					}
				}
				catch (Exception ex)
				{
					Console.WriteLine("snmp: bad request from " + remote + ": " + ex.Message);
				}
			}
		}

		/// <summary>The response to one request, or null when nothing is to be answered.</summary>
		private static byte[] Answer(byte[] request)
		{
			int nPos = 0;
			byte[] message = ReadTlv(request, ref nPos, out byte tag);
			nPos = 0;
			int nVersion = (int)IntOf(ReadTlv(message, ref nPos, out tag));
			string sCommunity = Encoding.UTF8.GetString(ReadTlv(message, ref nPos, out tag));
			byte[] pdu = ReadTlv(message, ref nPos, out byte pduType);
			// GetNextRequest and any PDU other than GetRequest or SetRequest get no reply here,
			// and so does any version other than 0. A standard SNMP v1 agent, by contrast, answers
			// GetNextRequest with the next object in its MIB.
			if (nVersion != 0 || (pduType != PDU_GET && pduType != PDU_SET))
			{
				return null;
			}
			if (pduType == PDU_GET ? (sCommunity != m_sCommunity && sCommunity != m_sWriteCommunity) : sCommunity != m_sWriteCommunity)
			{
				Console.WriteLine("snmp: community \"" + sCommunity + "\" refused");
				return null;
			}
			nPos = 0;
			byte[] requestId = ReadTlv(pdu, ref nPos, out tag);
			ReadTlv(pdu, ref nPos, out tag);
			ReadTlv(pdu, ref nPos, out tag);
			byte[] list = ReadTlv(pdu, ref nPos, out tag);
			List<KeyValuePair<string, Tuple<byte, byte[]>>> bindings = new List<KeyValuePair<string, Tuple<byte, byte[]>>>();
			nPos = 0;
			while (nPos < list.Length)
			{
				byte[] binding = ReadTlv(list, ref nPos, out tag);
				int nInner = 0;
				string sOid = OidText(ReadTlv(binding, ref nInner, out tag));
				byte[] value = ReadTlv(binding, ref nInner, out byte valueTag);
				bindings.Add(new KeyValuePair<string, Tuple<byte, byte[]>>(sOid, Tuple.Create(valueTag, value)));
			}

			int nStatus = NO_ERROR, nIndex = 0;
			List<byte[]> replyBindings = new List<byte[]>();
			lock (m_Lock)
			{
				for (int i = 0; i < bindings.Count && nStatus == NO_ERROR; i++)
				{
					MibEntry entry;
					Tuple<byte, byte[]> value = bindings[i].Value;
					if (!m_Mib.TryGetValue(bindings[i].Key, out entry) || (pduType == PDU_SET && entry.Check == null))
					{
						nStatus = NO_SUCH_NAME;
					}
					else if (pduType == PDU_SET && (value.Item1 != entry.Tag || !entry.Check(value.Item2)))
					{
						nStatus = BAD_VALUE;
					}
					if (nStatus != NO_ERROR)
					{
						nIndex = i + 1;
					}
				}
				foreach (KeyValuePair<string, Tuple<byte, byte[]>> binding in bindings)
				{
					byte valueTag = binding.Value.Item1;
					byte[] value = binding.Value.Item2;
					if (nStatus == NO_ERROR)
					{
						MibEntry entry = m_Mib[binding.Key];
						if (pduType == PDU_SET)
						{
							entry.Content = value;
							Console.WriteLine("snmp set " + binding.Key + " = " + Show(valueTag, value));
						}
						valueTag = entry.Tag;
						value = entry.Content;
					}
					replyBindings.Add(Tlv(0x30, Tlv(TAG_OID, OidContent(binding.Key)), Tlv(valueTag, value)));
				}
			}
			if (nStatus != NO_ERROR)
			{
				Console.WriteLine("snmp " + (pduType == PDU_SET ? "set" : "get") + " error " + nStatus + " at " + bindings[nIndex - 1].Key);
			}
			return Tlv(0x30, Tlv(TAG_INTEGER, IntContent(0)), Tlv(TAG_OCTETS, Encoding.UTF8.GetBytes(sCommunity)),
				Tlv(PDU_RESPONSE, Tlv(TAG_INTEGER, requestId), Tlv(TAG_INTEGER, IntContent(nStatus)), Tlv(TAG_INTEGER, IntContent(nIndex)),
					Tlv(0x30, replyBindings.ToArray())));
		}

		private static string Show(byte tag, byte[] value)
		{
			switch (tag)
			{
				case TAG_INTEGER: return IntOf(value).ToString();
				case TAG_IPADDRESS: return value.Length == 4 ? new IPAddress(value).ToString() : "?";
				case TAG_OCTETS: return value.Length == 16 ? new IPAddress(value).ToString() : "\"" + Encoding.UTF8.GetString(value) + "\"";
				default: return BitConverter.ToString(value);
			}
		}

		private static byte[] ReadTlv(byte[] data, ref int nPos, out byte tag)
		{
			tag = data[nPos];
			int nLength = data[nPos + 1];
			nPos += 2;
			if ((nLength & 0x80) != 0)
			{
				int nBytes = nLength & 0x7F;
				nLength = 0;
				for (int i = 0; i < nBytes; i++)
				{
					nLength = (nLength << 8) | data[nPos++];
				}
			}
			if (nPos + nLength > data.Length)
			{
				throw new InvalidDataException("truncated BER data");
			}
			byte[] content = new byte[nLength];
			Array.Copy(data, nPos, content, 0, nLength);
			nPos += nLength;
			return content;
		}

		private static byte[] Tlv(byte tag, params byte[][] parts)
		{
			byte[] content = parts.SelectMany(p => p).ToArray();
			List<byte> result = new List<byte> { tag };
			if (content.Length < 0x80)
			{
				result.Add((byte)content.Length);
			}
			else
			{
				result.Add(0x82);
				result.Add((byte)(content.Length >> 8));
				result.Add((byte)content.Length);
			}
			result.AddRange(content);
			return result.ToArray();
		}

		private static long IntOf(byte[] content)
		{
			long n = content.Length > 0 && (content[0] & 0x80) != 0 ? -1 : 0;
			foreach (byte b in content)
			{
				n = (n << 8) | b;
			}
			return n;
		}

		private static byte[] IntContent(long nValue)
		{
			List<byte> bytes = new List<byte>();
			do
			{
				bytes.Insert(0, (byte)nValue);
				nValue >>= 8;
			}
			while (!((nValue == 0 && (bytes[0] & 0x80) == 0) || (nValue == -1 && (bytes[0] & 0x80) != 0)));
			return bytes.ToArray();
		}

		private static byte[] OidContent(string sOid)
		{
			long[] ids = sOid.Trim('.').Split('.').Select(long.Parse).ToArray();
			List<byte> result = new List<byte>();
			List<long> subIds = new List<long> { ids[0] * 40 + (ids.Length > 1 ? ids[1] : 0) };
			subIds.AddRange(ids.Skip(2));
			foreach (long nId in subIds)
			{
				List<byte> part = new List<byte> { (byte)(nId & 0x7F) };
				for (long n = nId >> 7; n > 0; n >>= 7)
				{
					part.Insert(0, (byte)((n & 0x7F) | 0x80));
				}
				result.AddRange(part);
			}
			return result.ToArray();
		}

		private static string OidText(byte[] content)
		{
			StringBuilder sb = new StringBuilder();
			long nId = 0;
			foreach (byte b in content)
			{
				nId = (nId << 7) | (uint)(b & 0x7F);
				if ((b & 0x80) == 0)
				{
					if (sb.Length == 0)
					{
						long nFirst = Math.Min(nId / 40, 2);
						sb.Append(nFirst).Append('.').Append(nId - nFirst * 40);
					}
					else
					{
						sb.Append('.').Append(nId);
					}
					nId = 0;
				}
			}
			return sb.ToString();
		}
	}
}
