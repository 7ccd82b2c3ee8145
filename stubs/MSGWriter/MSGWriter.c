/* Stand-in for the Windows-only MSGWriter.dll: the functions that MSGWriterInterop declares,
 * writing an Outlook .msg file (an OLE2 compound file, MS-OXMSG) through libgsf.
 * Each returns 0 on success and a non-zero error code otherwise. */
#include <stdio.h>
#include <time.h>
#include <gsf/gsf-utils.h>
#include <gsf/gsf-output-stdio.h>
#include <gsf/gsf-outfile-msole.h>

typedef struct { guint32 tag; gchar *str; gsize len; } Prop; /* len: bytes of a binary (PT_BINARY) value */
typedef struct { gchar *path; GArray *props, *recips, *atts; guint64 time; } Msg;

static GPtrArray *msgs;

static Msg *get(guint32 h) { return msgs && h >= 1 && h <= msgs->len ? msgs->pdata[h - 1] : NULL; }

static void add(GArray *a, guint32 tag, const char *str)
{
	Prop p = { tag, g_strdup(str), 0 };
	g_array_append_val(a, p);
}

static int put(guint32 h, guint32 tag, const char *str)
{
	Msg *m = get(h);
	if (!m) return 1;
	add(m->props, tag, str);
	return 0;
}

/* A ';'-separated recipient line: the display line, and one recipient of the given type each. */
static int recips(guint32 h, guint32 tag, const char *str, guint32 type)
{
	Msg *m = get(h);
	if (!m) return 1;
	add(m->props, tag, str);
	char **names = g_strsplit(str, ";", -1);
	for (char **n = names; *n; n++) add(m->recips, type, *n);
	g_strfreev(names);
	return 0;
}

/* Property stream entry: tag, flags (readable, writable), then the value or a string's or binary's size. */
static void entry(GByteArray *ps, guint32 tag, guint64 val)
{
	guint32 e[4] = { tag, 6, (guint32)val, (guint32)(val >> 32) };
	g_byte_array_append(ps, (guint8 *)e, sizeof e);
}

static void stream(GsfOutfile *dir, const char *name, const void *data, gsize len)
{
	GsfOutput *o = gsf_outfile_new_child(dir, name, FALSE);
	gsf_output_write(o, len, data);
	gsf_output_close(o);
	g_object_unref(o);
}

/* A string (PT_UNICODE, UTF-16LE, size counting the terminating null) or binary property. */
static void value(GsfOutfile *dir, GByteArray *ps, Prop *p)
{
	char name[32];
	glong n = 0;
	gunichar2 *u = (p->tag & 0xFFFF) == 0x0102 ? NULL : g_utf8_to_utf16(p->str, -1, NULL, &n, NULL);
	snprintf(name, sizeof name, "__substg1.0_%08X", p->tag);
	stream(dir, name, u ? (void *)u : p->str, u ? n * 2 : p->len);
	entry(ps, p->tag, u ? n * 2 + 2 : p->len);
	g_free(u);
}

/* A recipient or attachment storage with its own properties stream (8-byte header). */
static void child(GsfOutfile *root, const char *kind, guint i, Prop *props, int n, guint32 tag, guint32 val)
{
	char name[48];
	guint8 header[8] = { 0 };
	GByteArray *ps = g_byte_array_append(g_byte_array_new(), header, sizeof header);
	snprintf(name, sizeof name, "__%s_version1.0_#%08X", kind, i);
	GsfOutfile *dir = GSF_OUTFILE(gsf_outfile_new_child(root, name, TRUE));
	for (int k = 0; k < n; k++) value(dir, ps, &props[k]);
	entry(ps, tag, val);
	stream(dir, "__properties_version1.0", ps->data, ps->len);
	gsf_output_close(GSF_OUTPUT(dir));
	g_object_unref(dir);
	g_byte_array_free(ps, TRUE);
}

static void clear(gpointer p) { g_free(((Prop *)p)->str); }

guint32 CreateMSGWriter(const char *path)
{
	Msg *m = g_new0(Msg, 1);
	m->path = g_strdup(path);
	m->props = g_array_new(FALSE, FALSE, sizeof(Prop));
	m->recips = g_array_new(FALSE, FALSE, sizeof(Prop));
	m->atts = g_array_new(FALSE, FALSE, sizeof(Prop));
	g_array_set_clear_func(m->props, clear);
	g_array_set_clear_func(m->recips, clear);
	g_array_set_clear_func(m->atts, clear);
	if (!msgs) msgs = g_ptr_array_new();
	g_ptr_array_add(msgs, m);
	return msgs->len;
}

int put_From(guint32 h, const char *s) { return put(h, 0x0C1A001F, s) || put(h, 0x0042001F, s); }
int put_FromEmail(guint32 h, const char *s) { return put(h, 0x0C1F001F, s); }
int put_To(guint32 h, const char *s) { return recips(h, 0x0E04001F, s, 1); }
int put_CC(guint32 h, const char *s) { return recips(h, 0x0E03001F, s, 2); }
int put_BCC(guint32 h, const char *s) { return recips(h, 0x0E02001F, s, 3); }
int put_Subject(guint32 h, const char *s) { return put(h, 0x0037001F, s); }
int put_MessageBody(guint32 h, const char *s) { return put(h, 0x1000001F, s); }

/* FILETIME: 100 ns ticks since 1601-01-01 UTC. */
int put_DeliveryDateUTC(guint32 h, int month, int day, int year, int hour, int minute, int second)
{
	Msg *m = get(h);
	struct tm t = { .tm_sec = second, .tm_min = minute, .tm_hour = hour, .tm_mday = day, .tm_mon = month - 1, .tm_year = year - 1900 };
	if (!m) return 1;
	m->time = (guint64)(timegm(&t) + 11644473600LL) * 10000000;
	return 0;
}

/* The file's bytes, attached under the display name: a pair of Props in atts. */
int put_AttachmentFileName(guint32 h, const char *file, const char *display)
{
	Msg *m = get(h);
	gchar *data;
	gsize len;
	if (!m) return 1;
	if (!g_file_get_contents(file, &data, &len, NULL)) return 2;
	Prop p = { 0x37010102, data, len };
	g_array_append_val(m->atts, p);
	add(m->atts, 0x3707001F, display);
	return 0;
}

int ProcessMSGWriter(guint32 h)
{
	Msg *m = get(h);
	if (!m) return 1;
	msgs->pdata[h - 1] = NULL;
	GsfOutput *sink = gsf_output_stdio_new(m->path, NULL);
	int err = sink ? 0 : 3;
	if (sink) {
		GsfOutfile *root = gsf_outfile_msole_new(sink);
		GByteArray *ps = g_byte_array_new();
		guint32 n = m->recips->len, a = m->atts->len / 2, header[8] = { 0, 0, n, a, n, a, 0, 0 };
		Prop cls = { 0x001A001F, "IPM.Note", 0 };
		g_byte_array_append(ps, (guint8 *)header, sizeof header);
		value(root, ps, &cls);
		for (guint i = 0; i < m->props->len; i++) value(root, ps, &g_array_index(m->props, Prop, i));
		entry(ps, 0x0E060040, m->time);
		entry(ps, 0x00390040, m->time);
		for (guint i = 0; i < n; i++) {
			Prop *r = &g_array_index(m->recips, Prop, i), name = { 0x3001001F, r->str, 0 };
			child(root, "recip", i, &name, 1, 0x0C150003, r->tag);
		}
		for (guint i = 0; i < a; i++) {
			Prop *f = &g_array_index(m->atts, Prop, 2 * i);
			Prop props[3] = { f[0], f[1], { 0x3001001F, f[1].str, 0 } };
			child(root, "attach", i, props, 3, 0x37050003, 1);
		}
		GsfOutput *nameid = gsf_outfile_new_child(root, "__nameid_version1.0", TRUE);
		gsf_output_close(nameid);
		g_object_unref(nameid);
		stream(root, "__properties_version1.0", ps->data, ps->len);
		if (!gsf_output_close(GSF_OUTPUT(root))) err = 3;
		g_object_unref(root);
		g_object_unref(sink);
		g_byte_array_free(ps, TRUE);
	}
	g_array_free(m->props, TRUE);
	g_array_free(m->recips, TRUE);
	g_array_free(m->atts, TRUE);
	g_free(m->path);
	g_free(m);
	return err;
}
