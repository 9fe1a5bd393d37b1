/* Stand-in for EcCmd.dll, the licence-key library, and for the key itself: SendCmd, which every
   modMain.Hwk call reaches. The connected key is a text file of name=value lines (id=, user=,
   updates=) whose path the environment variable ECCMD_KEY gives; unset, or no such file, means
   that no key is connected. Errors come back as a status below -1 with a message, as the real
   library reports them. Built as EcCmd.dll, an ELF shared object under that name, beside HaspUpd.exe. */
#include <stdio.h>
#include <stdlib.h>
#include <libxml/parser.h>
#include <libxml/tree.h>
#include "common.h"

#define NO_KEY "Chiave non trovata"

/* Reads the value of name from a file of name=value lines into buf ("" when the line is missing).
   Returns 0 when the file can't be read. */
static int read_value(const char *file, const char *name, char *buf, size_t size)
{
    char path[4096], line[1024], *value;
    FILE *f;

    unix_path(path, file, sizeof path);
    copy_out(buf, "", size);
    f = fopen(path, "r");
    if (!f)
        return 0;
    while (fgets(line, sizeof line, f)) {
        if ((value = value_of(line, name)) != NULL) {
            copy_out(buf, value, size);
            break;
        }
    }
    fclose(f);
    return 1;
}

static int key_value(const char *name, char *buf, size_t size)
{
    const char *key = getenv("ECCMD_KEY");
    copy_out(buf, "", size);
    return key != NULL && read_value(key, name, buf, size);
}

/* Writes the key file again with its updates line set to count. */
static int write_updates(long count)
{
    char text[16384] = "", line[1024], name[1024];
    const char *key = getenv("ECCMD_KEY");
    int found = 0;
    FILE *f = fopen(key, "r");

    if (!f)
        return 0;
    while (fgets(line, sizeof line, f)) {
        copy_out(name, line, sizeof name);
        if (value_of(name, "updates")) {
            snprintf(line, sizeof line, "updates=%ld\n", count);
            found = 1;
        }
        strncat(text, line, sizeof text - strlen(text) - 1);
    }
    fclose(f);
    if (!found)
        snprintf(text + strlen(text), sizeof text - strlen(text), "updates=%ld\n", count);
    f = fopen(key, "w");
    if (!f)
        return 0;
    fputs(text, f);
    return fclose(f) == 0;
}

/* The key as XML: <root><key kind="..."><info id="..." updates="..."/></key></root>. */
static void key_xml(const char *root, const char *kind, const char *id, const char *updates,
                    char *out, size_t size)
{
    xmlDocPtr doc = xmlNewDoc(BAD_CAST "1.0");
    xmlNodePtr key, info;
    xmlChar *text;
    int len;

    xmlDocSetRootElement(doc, xmlNewNode(NULL, BAD_CAST root));
    key = xmlNewChild(xmlDocGetRootElement(doc), NULL, BAD_CAST "key", NULL);
    if (kind)
        xmlSetProp(key, BAD_CAST "kind", BAD_CAST kind);
    info = xmlNewChild(key, NULL, BAD_CAST "info", NULL);
    xmlSetProp(info, BAD_CAST "id", BAD_CAST id);
    xmlSetProp(info, BAD_CAST "updates", BAD_CAST updates);
    xmlDocDumpMemory(doc, &text, &len);
    copy_out(out, (const char *)text, size);
    xmlFree(text);
    xmlFreeDoc(doc);
}

/* The id attribute of the first element, in document order, that has one. */
static xmlChar *first_id(xmlNodePtr node)
{
    xmlChar *id;
    for (; node; node = node->next) {
        if (node->type != XML_ELEMENT_NODE)
            continue;
        if ((id = xmlGetProp(node, BAD_CAST "id")) != NULL || (id = first_id(node->children)) != NULL)
            return id;
    }
    return NULL;
}

/* Applies a V2C to the connected key. Returns the error message, or NULL once it is applied. */
static const char *apply_v2c(const char *v2c, char *ack, size_t size)
{
    char id[256], updates[32];
    const char *error = NULL;
    xmlDocPtr doc;
    xmlChar *target = NULL;
    long count;

    if (!key_value("id", id, sizeof id))
        return NO_KEY;
    doc = xmlReadMemory(v2c, (int)strlen(v2c), NULL, NULL, XML_PARSE_NONET | XML_PARSE_NOERROR | XML_PARSE_NOWARNING);
    if (doc)
        target = first_id(xmlDocGetRootElement(doc));
    if (!target)
        error = "Aggiornamento non valido";
    else if (strcmp((const char *)target, id) != 0)
        error = "Aggiornamento per un'altra chiave";
    else {
        key_value("updates", updates, sizeof updates);
        count = atol(updates) + 1;
        if (!write_updates(count))
            error = "Impossibile aggiornare la chiave";
        else {
            snprintf(updates, sizeof updates, "%ld", count);
            key_xml("ack", NULL, id, updates, ack, size);
        }
    }
    xmlFree(target);
    xmlFreeDoc(doc);
    return error;
}

/* The outputs' sizes are those of the caller's buffers, which it fills with spaces beforehand. */
short SendCmd(int op, const char *in1, const char *in2, const char *in3, const char *in4,
              char *out1, char *out2, char *out3, char *merr)
{
    size_t size1 = strlen(out1) + 1, size2 = strlen(out2) + 1, sizeerr = strlen(merr) + 1;
    char id[256], updates[32], message[512];
    const char *error = NULL;

    (void)in2; (void)in3; (void)in4;
    copy_out(out1, "", size1);
    copy_out(out2, "", size2);
    copy_out(out3, "", strlen(out3) + 1);
    copy_out(merr, "", sizeerr);
    switch (op) {
    case 2: /* the user of the connected key */
        if (!key_value("user", out2, size2))
            return -1;
        break;
    case 6: /* the user of an Ec.lic file */
        if (!read_value(in1, "user", out1, size1)) {
            snprintf(message, sizeof message, "File di licenza non trovato: %s", in1);
            error = message;
        }
        break;
    case 12: /* the key's information (C2V): in1 "0" for a hardware key, "1" for a software one */
        if (!key_value("id", id, sizeof id))
            error = NO_KEY;
        else {
            key_value("updates", updates, sizeof updates);
            key_xml("c2v", strcmp(in1, "1") == 0 ? "SL" : "HL", id, *updates ? updates : "0", out1, size1);
        }
        break;
    case 13: /* applies an update (V2C) and gives its acknowledgement */
        error = apply_v2c(in1, out1, size1);
        break;
    default:
        snprintf(message, sizeof message, "Operazione non supportata: %d", op);
        error = message;
    }
    if (error) {
        copy_out(out1, "", size1);
        copy_out(merr, error, sizeerr);
        return -2;
    }
    return 0;
}
