/*
 * Build tool of the gdimgplug stand-in (not shipped): gives the exports of libgdimgplug.so the
 * Windows stdcall-decorated names that the VB Declares bind to (Alias "_GDIMGPLUG_Name@N").
 * GNU ld reads '@' in an object's symbol name as a symbol version, so the C sources spell the
 * '@' as '$' and this tool rewrites the last '$' of each dynamic symbol name to '@' in place
 * (same length, so no offset moves) and rebuilds the SysV .hash table (the library is linked
 * with --hash-style=sysv, so it is the only lookup table).
 * Usage: atnames lib.so
 */
#include <elf.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static unsigned long elf_hash(const unsigned char *name)
{
    unsigned long h = 0, g;
    while (*name) {
        h = (h << 4) + *name++;
        if ((g = h & 0xf0000000)) h ^= g >> 24;
        h &= ~g;
    }
    return h;
}

int main(int argc, char **argv)
{
    if (argc != 2) { fprintf(stderr, "usage: atnames lib.so\n"); return 2; }
    FILE *f = fopen(argv[1], "r+b");
    if (!f) { perror(argv[1]); return 1; }
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    unsigned char *b = malloc(size);
    fseek(f, 0, SEEK_SET);
    if (fread(b, 1, size, f) != (size_t)size) { perror("read"); return 1; }
    Elf64_Ehdr *eh = (Elf64_Ehdr *)b;
    if (memcmp(eh->e_ident, ELFMAG, SELFMAG) || eh->e_ident[EI_CLASS] != ELFCLASS64) {
        fprintf(stderr, "%s: not a 64-bit ELF file\n", argv[1]);
        return 1;
    }
    Elf64_Shdr *sh = (Elf64_Shdr *)(b + eh->e_shoff);
    Elf64_Shdr *dynsym = NULL, *hash = NULL;
    for (int i = 0; i < eh->e_shnum; i++) {
        if (sh[i].sh_type == SHT_DYNSYM) dynsym = &sh[i];
        if (sh[i].sh_type == SHT_HASH) hash = &sh[i];
        if (sh[i].sh_type == SHT_GNU_HASH) {
            fprintf(stderr, "%s: has a GNU hash table; link with -Wl,--hash-style=sysv\n", argv[1]);
            return 1;
        }
    }
    if (!dynsym || !hash) { fprintf(stderr, "%s: no .dynsym or .hash\n", argv[1]); return 1; }
    char *strtab = (char *)(b + sh[dynsym->sh_link].sh_offset);
    Elf64_Sym *syms = (Elf64_Sym *)(b + dynsym->sh_offset);
    size_t nsyms = dynsym->sh_size / sizeof(Elf64_Sym);
    int renamed = 0;
    for (size_t i = 1; i < nsyms; i++) {
        char *name = strtab + syms[i].st_name;
        char *d = strrchr(name, '$');
        if (d && syms[i].st_shndx != SHN_UNDEF) { *d = '@'; renamed++; }
    }
    /* .hash: nbucket, nchain, bucket[nbucket], chain[nchain] (32-bit words on x86-64) */
    Elf32_Word *h = (Elf32_Word *)(b + hash->sh_offset);
    Elf32_Word nbucket = h[0], nchain = h[1];
    Elf32_Word *bucket = h + 2, *chain = h + 2 + nbucket;
    memset(bucket, 0, nbucket * sizeof(Elf32_Word));
    memset(chain, 0, nchain * sizeof(Elf32_Word));
    for (Elf32_Word i = nchain; i-- > 1;) {
        unsigned long hv = elf_hash((unsigned char *)strtab + syms[i].st_name) % nbucket;
        chain[i] = bucket[hv];
        bucket[hv] = i;
    }
    fseek(f, 0, SEEK_SET);
    fwrite(b, 1, size, f);
    fclose(f);
    printf("atnames: %d export names decorated in %s\n", renamed, argv[1]);
    return 0;
}
