/*
 * vxi11.c - a plain stand-in for the vendor's VXI-11.dll and the Model 9009 unit behind it.
 *
 * The real library talks VXI-11 to a unit on the LAN; this one opens no socket: the unit lives
 * in this library's memory. It holds only the calls that UpdateForm makes. The unit is read from
 * VXI11_SERVERS, VXI11_MODEL, VXI11_SN, VXI11_REV, VXI11_DATE, VXI11_MAC and VXI11_USER_IDN at
 * each search (see README.md). Each call writes one line to standard error.
 * Build: gcc -shared -fPIC -o stubs/libvxi11.so stubs/vxi11.c (Mono maps VXI-11.dll to it
 * through src/App.config).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAXLINKS 64

static char seen[2048] = "\001"; /* the variables at the last search; no search yet */
static char servers[512], model[128], sn[128], rev[128], date[128], mac[13], user_idn[256];
static int has_user_idn, connected;
static int links[MAXLINKS], next_link = 1;
static char reply[1024], cal_date[128];
static int has_reply, cal_lock, saved_setup;

static const char *env_or(const char *name, const char *unset)
{
	const char *v = getenv(name);
	return v ? v : unset;
}

static void set_text(char *to, size_t size, const char *from, size_t n)
{
	if (n >= size) n = size - 1;
	memcpy(to, from, n);
	to[n] = 0;
}

static void drop_links(void)
{
	memset(links, 0, sizeof links);
	has_reply = 0;
}

/* Reads the unit from the environment; another unit on the LAN when it differs from the last read. */
static void read_unit(void)
{
	static const char *names[] = { "VXI11_SERVERS", "VXI11_MODEL", "VXI11_SN", "VXI11_REV",
		"VXI11_DATE", "VXI11_MAC", "VXI11_USER_IDN" };
	char now[2048] = "";
	size_t i, n;
	for (i = 0; i < sizeof names / sizeof *names; i++) {
		const char *v = getenv(names[i]);
		n = strlen(now);
		snprintf(now + n, sizeof now - n, "%s%s\002", v ? "=" : "-", v ? v : "");
	}
	if (strcmp(now, seen) == 0) return;
	strcpy(seen, now);
	snprintf(servers, sizeof servers, "%s", env_or("VXI11_SERVERS", "192.168.0.254"));
	snprintf(model, sizeof model, "%s", env_or("VXI11_MODEL", "ICS, Model 9009"));
	snprintf(sn, sizeof sn, "%s", env_or("VXI11_SN", "123456"));
	snprintf(rev, sizeof rev, "%s", env_or("VXI11_REV", "01.12"));
	snprintf(date, sizeof date, "%s", env_or("VXI11_DATE", "160101"));
	snprintf(mac, sizeof mac, "%s", env_or("VXI11_MAC", "0060B3000102"));
	has_user_idn = getenv("VXI11_USER_IDN") != NULL;
	snprintf(user_idn, sizeof user_idn, "%s", env_or("VXI11_USER_IDN", ""));
	connected = 0;
	drop_links();
}

/* Copies address entry (counting from 0) of the search list into name; 0 when there is none. */
static int server_entry(int entry, char *name)
{
	const char *p = servers;
	size_t n;
	for (;;) {
		p += strspn(p, " ");
		n = strcspn(p, " ");
		if (n == 0) return 0;
		if (entry-- == 0) break;
		p += n;
	}
	if (name) { memcpy(name, p, n); name[n] = 0; }
	return 1;
}

static int link_slot(int link)
{
	int i;
	for (i = 0; i < MAXLINKS; i++)
		if (links[i] == link && link > 0) return i;
	return -1;
}

int findVXIserver(int entry, char *name)
{
	int count = 0, status, found;
	if (entry == 0) {
		read_unit();
		while (server_entry(count, NULL)) count++;
		found = server_entry(0, name);
		status = count;
	} else {
		found = server_entry(entry, name);
		status = found ? 0 : -1;
	}
	fprintf(stderr, "vxi11: findVXIserver(%d) = %d %s\n", entry, status, found ? name : "");
	return status;
}

short create_link(const char *server, int pad, int sad, int lock, int *link)
{
	int i, status = -3;
	char name[512];
	for (i = 0; server_entry(i, name); i++)
		if (strcmp(name, server) == 0) { connected = 1; status = 0; break; }
	if (status == 0) {
		for (i = 0; i < MAXLINKS && links[i]; i++);
		if (i == MAXLINKS) status = -1;
		else *link = links[i] = next_link++;
	}
	fprintf(stderr, "vxi11: create_link(\"%s\", %d, %d, %d) = %d link %d\n", server, pad, sad, lock,
		status, status == 0 ? *link : 0);
	return status;
}

short destroy_link(int link)
{
	int i = link_slot(link);
	if (i >= 0) links[i] = 0;
	fprintf(stderr, "vxi11: destroy_link(%d) = %d\n", link, i >= 0 ? 0 : 4);
	return i >= 0 ? 0 : 4;
}

void disconnectEth488(void)
{
	connected = 0;
	drop_links();
	fprintf(stderr, "vxi11: disconnectEth488()\n");
}

short interface_name(int action, char *name)
{
	short status = connected ? 0 : -3;
	if (connected) strcpy(name, "inst0");
	fprintf(stderr, "vxi11: interface_name(%d) = %d\n", action, status);
	return status;
}

/* Runs one command line up to its line feed. */
static void run_command(const char *line, size_t n)
{
	static const struct { const char *name; char *value; size_t size; } sets[] = {
		{ "DIAG:REV ", rev, sizeof rev }, { "DIAG:SN ", sn, sizeof sn },
		{ "CAL:IDN ", user_idn, sizeof user_idn }, { "CAL:DATE ", cal_date, sizeof cal_date } };
	size_t i, k;
	if (n == 9 && strncmp(line, "DIAG:IDN?", 9) == 0) {
		snprintf(reply, sizeof reply, "%s, S/N %s, Rev %s, Date %s", model, sn, rev, date);
		has_reply = 1;
	} else if (n == 8 && strncmp(line, "CAL:IDN?", 8) == 0) {
		snprintf(reply, sizeof reply, "%s", has_user_idn ? user_idn : "Manufacturer default IDN");
		has_reply = 1;
	} else if (n > 9 && strncmp(line, "CAL:LOCK ", 9) == 0) {
		cal_lock = atoi(line + 9);
	} else if (n > 5 && strncmp(line, "*SAV ", 5) == 0) {
		saved_setup = atoi(line + 5);
	} else {
		for (i = 0; i < sizeof sets / sizeof *sets; i++) {
			k = strlen(sets[i].name);
			if (n >= k && strncmp(line, sets[i].name, k) == 0) {
				set_text(sets[i].value, sets[i].size, line + k, n - k);
				if (sets[i].value == user_idn) has_user_idn = 1;
			}
		}
	}
}

short device_write(int link, int flags, const char *data)
{
	size_t n = strcspn(data, "\n");
	short status = link_slot(link) < 0 ? 4 : 0;
	if (status == 0) run_command(data, n);
	fprintf(stderr, "vxi11: device_write(%d, %d, \"%.*s\") = %d\n", link, flags, (int)n, data, status);
	return status;
}

short device_read(int link, int flags, char *data, int *length, unsigned char term)
{
	short status = link_slot(link) < 0 ? 4 : has_reply ? 0 : 15;
	if (status == 0) {
		int n = snprintf(data, *length, "%s\n", reply);
		*length = n < *length ? n : *length - 1;
		has_reply = 0;
	}
	fprintf(stderr, "vxi11: device_read(%d, %d, %d) = %d \"%s\"\n", link, flags, term, status,
		status == 0 ? reply : "");
	return status;
}

short device_lock(int link, int flags, int locktmo)
{
	short status = link_slot(link) < 0 ? 4 : 0;
	fprintf(stderr, "vxi11: device_lock(%d, %d, %d) = %d\n", link, flags, locktmo, status);
	return status;
}

short device_unlock(int link)
{
	short status = link_slot(link) < 0 ? 4 : 0;
	fprintf(stderr, "vxi11: device_unlock(%d) = %d\n", link, status);
	return status;
}

short queryBusStatus(int link, int typ, int *result)
{
	short status = link_slot(link) < 0 ? 4 : 0;
	*result = 0;
	fprintf(stderr, "vxi11: queryBusStatus(%d, %d) = %d result 0\n", link, typ, status);
	return status;
}

short mac_address(int action, char *text)
{
	short status = connected ? 0 : -3;
	if (connected && action == 0) strcpy(text, mac);
	if (connected && action == 1) set_text(mac, sizeof mac, text, strlen(text));
	fprintf(stderr, "vxi11: mac_address(%d) = %d %s\n", action, status, mac);
	return status;
}

/* 6 with no connection, 5 when a file of the list is missing or unreadable, else 0. */
static short check_files(const char *list, char separator)
{
	char name[1024];
	const char *p = list;
	short status = connected ? 0 : 6;
	while (status == 0) {
		size_t n = strcspn(p, (char[]){ separator, 0 });
		FILE *f;
		set_text(name, sizeof name, p, n);
		f = fopen(name, "rb");
		if (!f) status = 5;
		else fclose(f);
		if (p[n] == 0) break;
		p += n + 1;
	}
	return status;
}

short flash_file_internal(const char *filename)
{
	short status = check_files(filename, 0);
	fprintf(stderr, "vxi11: flash_file_internal(\"%s\") = %d\n", filename, status);
	return status;
}

/* A main image erases the serial number, MAC address and user IDN; its first line is the date code. */
short flash_file(int image, const char *filename)
{
	short status = check_files(filename, 0);
	FILE *f;
	if (status == 0 && (f = fopen(filename, "rb")) != NULL) {
		if (!fgets(date, sizeof date, f)) date[0] = 0;
		date[strcspn(date, "\r\n")] = 0;
		fclose(f);
		sn[0] = 0;
		strcpy(mac, "000000000000");
		has_user_idn = 0;
		user_idn[0] = 0;
	}
	fprintf(stderr, "vxi11: flash_file(%d, \"%s\") = %d date %s\n", image, filename, status, date);
	return status;
}

short flash_9k_webservice(const char *list)
{
	short status = check_files(list, ':');
	fprintf(stderr, "vxi11: flash_9k_webservice(\"%s\") = %d\n", list, status);
	return status;
}

short commit_config(void)
{
	short status = connected ? 0 : -3;
	fprintf(stderr, "vxi11: commit_config() = %d\n", status);
	return status;
}

/* The unit restarts: every link and the connection drop, and it answers the next search. */
short reboot(void)
{
	short status = connected ? 0 : -3;
	connected = 0;
	drop_links();
	fprintf(stderr, "vxi11: reboot() = %d\n", status);
	return status;
}
